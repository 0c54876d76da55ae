/*
 * Builds the chart's default right-click menu as a tree of NativeMenuItem objects, in a fixed
 * top-to-bottom order. Most entries wrap a chart command object bound to this chart and are turned
 * into menu items through ToNativeMenuItem with the chart's CommandProcessor, so clicking an item
 * runs that command. A few entries are built by hand instead: the data ranges come from the model,
 * the rollover contracts come from the global symbol list when its delegate runs, and the
 * indicator templates come from a callback on an application command. The order entry item is the
 * only conditional top-level entry besides rollover, and the result is returned as a new list on
 * every call.
 */
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Chart;
using TradingPlatform.BusinessLayer.Quotes;
using TradingPlatform.BusinessLayer.TradeProcessing;
using TradingPlatform.BusinessLayer.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.ChartSubplotData;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.Control._Impl;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.MVC.View;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.RequestPath;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.Spanning._Impl;
using TradingPlatform.PresentationLayer.Plugins.Renderers.Chart.TimeFrame;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Drawings;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.General.View;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Indicators;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.Overlays;
using TradingPlatform.PresentationLayer.Renderers.Chart.Commands.VolumeAnalysis;
using TradingPlatform.PresentationLayer.Renderers.Chart.Extensions;
using TradingPlatform.PresentationLayer.Renderers.Chart.MVCLine;
using TradingPlatform.PresentationLayer.Renderers.Chart.Page;
using TradingPlatform.PresentationLayer.Renderers.Chart.Panel;
using TradingPlatform.PresentationLayer.Renderers.Chart.PlayBackManager;
using TradingPlatform.PresentationLayer.Renderers.Chart.Screen;
using TradingPlatform.PresentationLayer.Renderers.Chart.Subplot;
using TradingPlatform.PresentationLayer.Renderers.Chart.Subplot.Indicator;
using TradingPlatform.PresentationLayer.Renderers.Chart.Subplot.Indicator.Plot;
using TradingPlatform.PresentationLayer.Renderers.Chart.Thickness;
using TradingPlatform.PresentationLayer.Styles;
using TradingPlatform.PresentationLayer.Tab;
using TradingPlatform.Serialization;
using TradingPlatform.Serialization.MVC.Impl;
using TradingPlatform.ServiceLayer;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Collections.Concurrent;
using TradingPlatform.ExchangeAdapter.MarketData;
using TradingPlatform.PresentationLayer.Renderers.Chart.Interfaces;

#pragma warning disable CS1591 

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
    public partial class Chart : ChartBase,
        ICustomizable,
        IScrollableChart,
        ICrosshairable,
        IMvcView<ModelDataType>, IChart
    {
        /// <summary>
        /// Virtual so a derived chart can replace or extend the menu. Each call builds a fresh list
        /// and fresh command objects, so the menu reflects the chart's current state at the moment
        /// it is requested. Callers get only top-level items; submenus hang off each item's Items
        /// list or, for rollover, off ItemsInitizalizationFunc.
        /// </summary>
        protected virtual List<NativeMenuItem> GetDefaultChartMenu()
        {
            // Items are appended in display order, so the position of each Add call below decides
            // where the entry appears in the menu.
            var itemsList = new List<NativeMenuItem>();

            // The order entry entry needs all three checks: a hover window, an instrument, and an
            // instrument whose state is Fine. If any one fails, the menu starts directly with
            // symbol lookup and no leading separator.
            if (this.HoverWindow != null && this.Instrument != null && this.Instrument.State == BusinessObjectState.Fine)
            {
                // The separator is added only together with the order entry item, so the menu
                // never opens with a lone separator.
                itemsList.Add(this.CreateOrderEntryMenuItem());
                itemsList.Add(new NativeMenuSeparator());
            }
            // Items built with NativeMenuClickType.Close differ in click type from the View
            // submenu further down, which uses Classic for every entry.
            itemsList.Add(new OpenSymbolLookupChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            itemsList.Add(new ShowObjectsManagerChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            itemsList.Add(new NativeMenuSeparator());

            // The chart style submenu holds one ChangeStyleChartCommand per ChartDrawingType
            // listed. Adding a new style means adding another entry to this list; the order of the
            // list is the order shown.
            var symbolSettingsItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Settings, null, StandardLocKeys.Group),
                Items = new List<NativeMenuItem>
                {
                    new ChangeStyleChartCommand(this, ChartDrawingType.Candle).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.Bar).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.HLC).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.BarHL).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.HL).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.Line).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.DotLine).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.Area).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ChangeStyleChartCommand(this, ChartDrawingType.Mitano).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close)
                }
            };

            // The aggregation entry follows the style submenu directly, without a separator
            // between them.
            itemsList.Add(symbolSettingsItem);
            // ChangeAggregationChartCommand is added as a single item, not as a submenu built
            // here.
            itemsList.Add(new ChangeAggregationChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));

            // One entry is created for each pair returned by Model.GetAllowedRanges(): the key
            // becomes the text and the value's Start and End are passed to ChangeDataRange on
            // click. The click handler casts sender back to ChartMenuSenderItem, so it depends on
            // the menu passing the clicked item as sender. Chart is set on each item so
            // ChangeDataRange has a chart to act on. If no ranges are allowed, the submenu is
            // created with an empty Items list.
            itemsList.Add(new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Range, null, StandardLocKeys.Group),
                Items = this.Model.GetAllowedRanges().Select(p => new ChartMenuSenderItem(p.Key, (sender, args) => ((ChartMenuSenderItem)sender).ChangeDataRange(p.Value.Start, p.Value.End)) { Chart = this }).ToList<NativeMenuItem>()
            });

            // Unlike the order entry check, Instrument is dereferenced here without a null test in
            // this method.
            if (this.Instrument.IsAllowedForRollover())
            {
                // The rollover submenu is given a delegate rather than a fixed Items list, so the
                // contract list is computed when the delegate is invoked, not when this menu is
                // built.
                itemsList.Add(new NativeMenuItem()
                {
                    Text = loc._(StandardLocKeys.Rollover, null, StandardLocKeys.Group),
                    ItemsInitizalizationFunc = delegate
                    {
                        // A new list is built on every invocation, so repeated invocations never
                        // accumulate duplicate entries.
                        var list = new List<NativeMenuItem>();
                        // First pass keeps only symbols that have contract information, so that
                        // ContractAddInfo can be read in the loop below.
                        List<Symbol> auxSymbols = Core.Instance.Symbols.Where(p => p.IsContractAddInfoAvailable).ToList();
                        List<Symbol> availableSymbols = new List<Symbol>();

                        foreach (var symbol in auxSymbols)
                        {
                            // A symbol qualifies when its contract's BaseSymbol equals the chart
                            // instrument's BaseSymbol. The current instrument itself normally
                            // matches too and is removed later.
                            if (symbol.IsContractAddInfoAvailable && symbol.ContractAddInfo.BaseSymbol == this.Instrument.BaseSymbol)
                            {
                                availableSymbols.Add(symbol);
                            }
                        }

                        // A count of one or less means only the current contract, or none, shares
                        // the base symbol, so there is nothing to roll over to and the empty list
                        // is returned. For example, with contracts A, B and C sharing a base
                        // symbol and the chart on B, the count is 3, and A and C become menu
                        // entries.
                        if (availableSymbols.Count > 1)
                        {
                            // SortByState reorders availableSymbols in place before items are
                            // created, so the menu order follows that sort rather than the order
                            // of Core.Instance.Symbols.
                            this.SortByState(availableSymbols);
                            foreach (Symbol symbol in availableSymbols)
                            {
                                // The chart's own instrument is skipped, so the submenu lists only
                                // the other contracts.
                                if (symbol != this.Instrument)
                                {
                                    // The item text is the symbol name only.
                                    var name = $"{symbol.Name}";
                                    // Every item shares SymbolRolloverMenuAction. The handler has
                                    // to tell contracts apart from the clicked item, and here each
                                    // item differs only by its name.
                                    ChartMenuSenderItem item = new ChartMenuSenderItem(name, this.SymbolRolloverMenuAction);
                                    list.Add(item);
                                }
                            }
                        }
                        // An empty list is returned when fewer than two contracts match. Whatever
                        // shows an empty submenu is left to the caller of the delegate.
                        return list;
                    }
                });
                // This separator is part of the rollover block, so it appears only when rollover
                // is allowed.
                itemsList.Add(new NativeMenuSeparator());
            }

            // The overlays submenu groups an open-screen command, a visibility toggle and a
            // remove-all command, each separated so the destructive action stands apart.
            var overlayItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Overlays, null, StandardLocKeys.Group),
                Items = new List<NativeMenuItem>
                {
                  new OpenOverlayScreenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                  new NativeMenuSeparator(),
                  new AllOverlaysVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close,StandardLocKeys.VisibilityToggle),
                  new NativeMenuSeparator(),
                  new RemoveAllOverlaysChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),

                }
            };

            itemsList.Add(overlayItem);

            // The lookup item is kept in a variable because its Visible value is also used for the
            // whole Indicators submenu below.
            var indicatorLoockup = new OpenIndicatorsLookupChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close);

            // Starts as an empty list, so if the callback below never runs, no favourites are
            // added and the code still works.
            List<string> items = new List<string>();

            // The template names arrive only through this callback. The method reads them right
            // after SendCommand returns, so they show up only if the callback has run by then.
            ApplicationCommandGetAllowedIndicatorsTemplates cmd = new ApplicationCommandGetAllowedIndicatorsTemplates()
            {
                Callback = (templateNames) =>
                {
                    // The callback replaces the local list reference rather than copying names
                    // into it, so a null argument leaves items null.
                    items = templateNames;
                }
            };
            // SendCommand is the only point where the callback can deliver names before the
            // favourites are built below.
            Application.Instance.SendCommand(cmd);

            // One submenu per template name is collected here and appended to the Indicators
            // submenu after its fixed entries.
            List<NativeMenuItem> favourites = new List<NativeMenuItem>();
            // Guards against the callback having assigned null. An empty list simply yields no
            // favourites.
            if (items != null)
            {
                foreach (string item in items)
                {
                    // The template name is the submenu text. Each child item below also carries it
                    // in Tag, so the shared handlers can tell which template was chosen.
                    NativeMenuItem fav = new NativeMenuItem()
                    {
                        Text = item,
                        Items = new List<NativeMenuItem>()
                    };
                    // Apply is wired to Load, while the AddTo entry below is wired to Apply. The
                    // handler names and the labels do not line up one to one.
                    fav.Items.Add(new NativeMenuItem()
                    {
                        Text = StandardLocKeys.Apply,
                        Tag = item,
                        Action = Load
                    });
                    // AddTo runs the Apply handler with the same template name in Tag.
                    fav.Items.Add(new NativeMenuItem()
                    {
                        Text = StandardLocKeys.AddTo,
                        Tag = item,
                        Action = Apply
                    });
                    fav.Items.Add(new NativeMenuSeparator());
                    // The RemoveAll entry calls Delete for this template. The separator before it
                    // keeps it apart from the two entries that load a template.
                    fav.Items.Add(new NativeMenuItem()
                    {
                        Text = StandardLocKeys.RemoveAll,
                        Tag = item,
                        Action = Delete
                    });
                    // Rename receives the template name through Tag like the other three entries.
                    fav.Items.Add(new NativeMenuItem()
                    {
                        Text = StandardLocKeys.Rename,
                        Tag = item,
                        Action = Rename
                    });

                    // Favourites keep the order in which the callback returned the template names.
                    favourites.Add(fav);
                }
            }

            // Save is attached directly as the action, not through the command processor, unlike
            // the command-based items.
            NativeMenuItem addFavItem = new NativeMenuItem()
            {
                Text = loc._(StandardLocKeys.Add, null, StandardLocKeys.Group),
                Action = Save
            };

            // The whole Indicators submenu is hidden whenever the lookup item is hidden, taking
            // the favourites and the add entry with it.
            var indicatorsItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Indicators, null, StandardLocKeys.Group),
                Visible = indicatorLoockup.Visible,
                Items = new List<NativeMenuItem>
                {
                    indicatorLoockup,
                    new AllIndicatorsVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close,StandardLocKeys.VisibilityToggle),
                    new RemoveAllIndicatorsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    addFavItem
                }
            };

            // This separator is added even when there are no favourites, so in that case the
            // submenu ends with a separator.
            indicatorsItem.Items.Add(new NativeMenuSeparator());
            // Favourites go last, after the fixed entries and the add entry.
            indicatorsItem.Items.AddRange(favourites);

            itemsList.Add(indicatorsItem);

            // The Drawings submenu nests one group per drawing family, each a list of
            // CreationDrawingChartCommand entries keyed by DrawingType. The group is followed by
            // commands that act on existing drawings: remove selected, copy, paste, visibility,
            // lock and remove all.
            var drawingsItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Drawings, null, StandardLocKeys.Group),
                Items = new List<NativeMenuItem>
                {
                    new NativeMenuItem
                    {
                        // Group headers such as this one have only text and children, no action of
                        // their own.
                        Text = loc._(StandardLocKeys.Lines, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.HorizontalLine).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.VerticalLine).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.CrossLine).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Sequential).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.TrendLine).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.TrendChannel).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Arrow).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                        }
                    },
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Ruler, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.DifferenceRuler).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciRuler).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.ROC).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.GannSpeedLines).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.NumberBars).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.BuyOrSellVolume).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                        }
                    },
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Pitchforks, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.PitchfolkSchiff).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.PitchfolkSchiffModified).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.PitchfolkSchiffModified2).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                        }

                    },
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Shape, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.Rectangle).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Triangle).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                        }
                    },
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Annotation, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.Comment).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.VerticalText).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Price).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Flag).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Emoji).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.Note).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                        }

                    },
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Chart, null, StandardLocKeys.Group),
                        Items  = new List<NativeMenuItem>
                        {
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciTimeZone).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciFan).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciArcs).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciRetracement).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciExpansion).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.GanntSquare).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.GanntFan).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.ErrorChannel).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.RegressionChannel).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.SelectedArea).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.AndrewPitchforks).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciWaveChannel).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciWaveTimeExtension).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            new CreationDrawingChartCommand(this, DrawingType.FibonacciCirclesWaveExtension).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                            }
                    },
                    new NativeMenuSeparator(),
                    new RemoveSelectedDrawingsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new CopyDrawingsChartCommand(this, CopyDrawingsScope.Selected).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new CopyDrawingsChartCommand(this, CopyDrawingsScope.All).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new PasteDrawingsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new AllDrawingsVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close,StandardLocKeys.VisibilityToggle),
                    new NativeMenuSeparator(),
                    new SetLockDrawingsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new RemoveAllDrawingsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                }
            };

            // Drawings is added after Indicators and before Analysis, so the top-level order runs
            // overlays, indicators, drawings, analysis.
            itemsList.Add(drawingsItem);

            // The analysis submenu mixes visibility commands with two CreationDrawingChartCommand
            // entries (TPOCalculationProfile and NPOC). Those two create drawings like the
            // Drawings submenu does, but are listed here.
            var analysisItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.Analysis, null, StandardLocKeys.Group),
                Items = new List<NativeMenuItem>
                {
                    new ShowVolumeAnalysisToolbarChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new SetClusterVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new SetLeftProfileVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new SetRightProfileVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new SetTimeStatisticsVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new SetTimeHistogramVisibilityChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new ShowTimeAndSalesChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),

                    new NativeMenuSeparator(),
                    new CreationDrawingChartCommand(this, DrawingType.TPOCalculationProfile).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new CreationDrawingChartCommand(this,DrawingType.NPOC).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close),
                    new NativeMenuSeparator(),
                    new OpenVolumeAnalysisSettingsChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close)
                }
            };

            // Analysis closes the group of tool submenus. The separator that follows divides it
            // from the view settings.
            itemsList.Add(analysisItem);

            // Separates the tool submenus from the view and synchronization settings.
            itemsList.Add(new NativeMenuSeparator());
            // Every entry in this submenu, including the nested Daily group, uses
            // NativeMenuClickType.Classic instead of Close. Tag holds the bare
            // StandardLocKeys.View value, while Text holds the result of loc._ for that key.
            NativeMenuItem viewItem = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.View, null, StandardLocKeys.Group),
                Tag = StandardLocKeys.View,
                Items = new List<NativeMenuItem>
                {
                    new ShowPositionsChartCommand(this).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Classic),
                    new ShowOrdersChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowTakeProfitChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowStopLossChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowTradesChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new NativeMenuSeparator(),
                    new NativeMenuItem
                    {
                        Text = loc._(StandardLocKeys.Daily, null, StandardLocKeys.Group),
                        Items = new List<NativeMenuItem>
                        {
                            new ShowOpenPriceChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowDayHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowDayMiddlePriceChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowDayLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowWeekOpenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowWeekHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowWeekMiddleChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowWeekLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowMonthOpenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowMonthHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowMonthMiddleChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowMonthLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousDayOpenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousDayHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousDayMiddlePriceChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousDayLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousCloseLineChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPrevSettlementPriceChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousWeekOpenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousWeekHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousWeekMiddleChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousWeekLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousMonthOpenChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousMonthHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousMonthMiddleChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPreviousMonthLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPriceLimitHighChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                            new ShowPriceLimitLowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic)
                        }
                    },
                    new NativeMenuSeparator(),
                    new ShowTimeToNextBarChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowInfoWindowChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowVolumeChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowGridTimeChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowGridPriceChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowToolbarChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowQuickOrderEntryChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowTradingToolbarChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowObjectsToolbarChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                    new ShowSymbolDescriptionChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Classic),
                }
            };
            // View is added before crosshair synchronization, so it sits directly under the
            // separator.
            itemsList.Add(viewItem);

            // The first command is created with null instead of a
            // ChartCrossHairRendererSynhronizationType, so it is a separate entry alongside one
            // entry per listed type. Like View, this item stores its bare key in Tag.
            var crosshairSynhronizationType = new NativeMenuItem
            {
                Text = loc._(StandardLocKeys.CrosshairSynchronization, null, StandardLocKeys.Group),
                Tag = StandardLocKeys.CrosshairSynchronization,
                Items = new List<NativeMenuItem>
                {
                    new CrosshairSynhronizationTypeChartCommand(this, null).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close),
                    new CrosshairSynhronizationTypeChartCommand(this,ChartCrossHairRendererSynhronizationType.CurrentChart).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close),
                    new CrosshairSynhronizationTypeChartCommand(this,ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbol).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close),
                    new CrosshairSynhronizationTypeChartCommand(this,ChartCrossHairRendererSynhronizationType.AllChartWithSameSymbolScroll).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close),
                    new CrosshairSynhronizationTypeChartCommand(this,ChartCrossHairRendererSynhronizationType.AllCharts).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close),
                    new CrosshairSynhronizationTypeChartCommand(this,ChartCrossHairRendererSynhronizationType.AllChartsScroll).ToNativeMenuItem(this.CommandProcessor,NativeMenuClickType.Close)
                },
            };
            // Crosshair synchronization is the last submenu. Only single commands follow it.
            itemsList.Add(crosshairSynhronizationType);

            itemsList.Add(new NativeMenuSeparator());

            // The final group is made of single commands, not submenus, placed after one
            // separator.
            itemsList.Add(new ExportChartCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            // RefreshChartCommand is added twice, once with true and once with false. The flag is
            // the only difference between the two entries.
            itemsList.Add(new RefreshChartCommand(this, true).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            itemsList.Add(new RefreshChartCommand(this, false).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            // Chart settings is always the last entry.
            itemsList.Add(new OpenChartSettingsCommand(this).ToNativeMenuItem(this.CommandProcessor, NativeMenuClickType.Close));
            // The list is returned without filtering, so hidden or disabled state is left to each
            // item's own properties, such as the Indicators submenu's Visible value.
            return itemsList;
        }
    }
}
