/*
 * Drives a scrolling ticker tape in an HTML view. Each symbol gets one data provider and an item
 * controller in a left list, plus a clone in a right list while the tape is animated. A background
 * loop runs while the tape is visible and has tickers. It refreshes every item, re-measures the
 * lists and sleeps 500 ms between passes, and the tape animates only when the left list is about
 * as wide as the middle block. tickersLock guards the lists and the animation switch, and each
 * cancellation source runs at most one loop. Symbols and change type persist through hidden
 * settings and can be replaced from a settings screen.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace ControlCenter.TickerTape
{
    /// <summary>
    /// Implements ICustomizable through Settings, which stores the symbol list and the change type
    /// as hidden items.
    /// </summary>
    class TickerTapeViewController : ViewController, ICustomizable
    {
        private const string TAPE_IN_ID = "tapeIn";
        private const string TAPE_ID = "tape";
        private const string MID_BLOCK_ID = "midBlock";
        private const string LEFT_TICKERS_LIST_ID = "tickersList_left";
        private const string RIGHT_TICKERS_LIST_ID = "tickersList_right";
        private const string EMPTY_MESSAGE_ID = "emptyMessage";
        private const string EMPTY_SUB_MESSAGE_ID = "emptySubMessage";
        private const string TICKERS_LIST_TEMPLATE = "tickersList";
        private const string EMPTY_CSS_CLASS = "empty";

        /// <summary>
        /// Pause after each refresh pass, so a full cycle is this delay plus the time taken to
        /// update items and measure bounds.
        /// </summary>
        private const int UPDATE_ITEMS_DELAY_MS = 500;

        private bool isAnimated;
        private bool isEmpty;

        /// <summary>
        /// Item controllers of the left list, one for each entry of dataProvidersCache, added in
        /// the same order.
        /// </summary>
        private readonly List<TickerTapeSymbolItemViewController> leftTickersTapeCache;
        /// <summary>
        /// Clone controllers of the right list. It is filled only while IsAnimated is true and
        /// emptied when it turns false.
        /// </summary>
        private readonly List<TickerTapeSymbolItemViewController> rightTickersTapeCache;
        /// <summary>
        /// One provider per added symbol, shared by that symbol's left and right controllers.
        /// ClearAll and Dispose dispose the providers.
        /// </summary>
        private readonly List<TickerTapeSymbolItemDataProvider> dataProvidersCache;

        /// <summary>
        /// Current cancellation source. StopUpdateTask cancels it and installs a fresh one, so the
        /// next StartUpdateTask starts a new loop.
        /// </summary>
        private CancellationTokenSource cts;
        /// <summary>
        /// Source whose loop was last started. Comparing it with cts keeps StartUpdateTask from
        /// starting a second loop for the same source.
        /// </summary>
        private CancellationTokenSource runningUpdateSource;
        /// <summary>
        /// Guards the three lists and the animation switch, because the update loop reads them on a
        /// background thread.
        /// </summary>
        private readonly object tickersLock = new object();

        /// <summary>
        /// Passed by value to each item controller when it is created. This is why the settings
        /// callback and the Settings setter assign it before AddTickers.
        /// </summary>
        public TickerTapeSymbolItemChangeType ChangeType { get; private set; }

        public bool IsAnimated
        {
            get => isAnimated;
            // Acts only on a real change, and runs under tickersLock. The lock is re-entrant, so
            // callers already holding it can set this. Turning animation on adds a right list
            // after tapeIn, fills it with clones and adds the animate and clone classes. Turning
            // it off disposes the clones and removes the list.
            private set
            {
                lock (tickersLock)
                {
                    if (isAnimated == value)
                        return;

                    isAnimated = value;

                    if (value)
                    {
                        // The right list element must exist before CreateRightTickerItems places
                        // clones in it.
                        BindedObject.InsertTemplate(TICKERS_LIST_TEMPLATE, RIGHT_TICKERS_LIST_ID, TAPE_IN_ID, HtmlInsertPosition.AfterEnd);
                        CreateRightTickerItems();
                        BindedObject.UpdateHtml(ElementId, HtmlAction.AddClass, "animate");
                        BindedObject.UpdateHtml(RIGHT_TICKERS_LIST_ID, HtmlAction.AddClass, "clone");
                    }
                    else
                    {
                        // Clones are disposed before their list element is removed.
                        RemoveRightTickerItems();
                        BindedObject.UpdateHtml(ElementId, HtmlAction.RemoveClass, "animate");
                        BindedObject.UpdateHtml(RIGHT_TICKERS_LIST_ID, HtmlAction.RemoveElement, string.Empty);
                    }
                }
            }
        }

        public bool IsEmpty
        {
            get => isEmpty;
            // Toggles the empty class on tapeIn only when the value actually changes.
            private set
            {
                if (isEmpty == value)
                    return;

                isEmpty = value;
                BindedObject.UpdateHtml(TAPE_IN_ID, value ? HtmlAction.AddClass : HtmlAction.RemoveClass, EMPTY_CSS_CLASS);
            }
        }

        /// <summary>
        /// Starts with relative change and a live cancellation source. No loop runs until
        /// StartUpdateTask is called.
        /// </summary>
        public TickerTapeViewController(IHtmlBindable bindedObject) : base(bindedObject, TAPE_IN_ID)
        {
            ChangeType = TickerTapeSymbolItemChangeType.RelativeChange;

            leftTickersTapeCache = new List<TickerTapeSymbolItemViewController>();
            rightTickersTapeCache = new List<TickerTapeSymbolItemViewController>();
            dataProvidersCache = new List<TickerTapeSymbolItemDataProvider>();

            cts = new CancellationTokenSource();
        }

        protected override void OnInitialize()
        {
            base.OnInitialize();
            BindedObject.InsertTemplate(TICKERS_LIST_TEMPLATE, LEFT_TICKERS_LIST_ID, TAPE_IN_ID, HtmlInsertPosition.AfterEnd);
            // The field starts false, so this assignment is a real change and adds the empty
            // class.
            IsEmpty = true;
        }

        protected override void SubscribeEvents()
        {
            // Clicks lead to OnClick, which opens the settings screen only while the tape is
            // empty.
            BindedObject.AddEventHandler(ElementId, "onclick", new JavaScriptHandler(OnClick), true, "value");
            base.SubscribeEvents();
        }

        protected override void UnsubscribeEvents()
        {
            BindedObject.RemoveEventHandler(ElementId, "onclick", new JavaScriptHandler(OnClick));
            base.UnsubscribeEvents();
        }

        internal void Localize()
        {
            // Nothing is localized until a bound view exists.
            if (BindedObject == null)
                return;

            BindedObject.UpdateHtml(EMPTY_MESSAGE_ID, HtmlAction.SetProperty, loc._("No tickers yet"));
            BindedObject.UpdateHtml(EMPTY_SUB_MESSAGE_ID, HtmlAction.SetProperty, loc._("Click to add symbols"));
        }

        /// <summary>
        /// Each symbol is stored as a hidden item named by its position, such as Symbol #0 and
        /// Symbol #1 for two tickers, inside the TickerTapeSymbols group. The change type is stored
        /// as its integer value.
        /// </summary>
        public IList<SettingItem> Settings
        {
            get
            {
                var settings = new List<SettingItem>();
                var symbols = new List<SettingItem>();
                for (int i = 0; i < dataProvidersCache.Count; i++)
                    symbols.Add(new SettingItemSymbol($"Symbol #{i}", dataProvidersCache[i].Symbol) { VisibilityMode = VisibilityMode.HiddenSetting });
                settings.Add(new SettingItemGroup("TickerTapeSymbols", symbols));
                settings.Add(new SettingItemInteger("TickerTapeChangeType", (int)ChangeType) { VisibilityMode = VisibilityMode.HiddenSetting });
                return settings;
            }
            set
            {
                // A missing or non-integer value keeps the current change type. It is set before
                // AddTickers so that restored tickers use it.
                int? improvedChangeType = (value.GetItemByName("TickerTapeChangeType")?.Value as int?);
                if (improvedChangeType is int ct)
                    ChangeType = (TickerTapeSymbolItemChangeType)ct;
                // Only non-null Symbol values are kept. If none remain nothing is added. Existing
                // tickers are not cleared here.
                if (value.GetItemByName("TickerTapeSymbols")?.Value is IList<SettingItem> symbolsSettingItem)
                {
                    var symbols = new List<Symbol>();
                    foreach (var x in symbolsSettingItem)
                        if (x is SettingItemSymbol symbol)
                            if (symbol?.Value is Symbol s)
                                symbols.Add(s);
                    if (symbols.Count > 0)
                        AddTickers(symbols.ToArray());
                }
            }
        }

        /// <summary>
        /// Cancels the loop, then disposes every controller and provider under the lock, so this
        /// cannot overlap a running pass.
        /// </summary>
        public override void Dispose()
        {
            StopUpdateTask();
            lock (tickersLock)
            {
                foreach (var tickerTapeItem in leftTickersTapeCache)
                    RemoveController(tickerTapeItem);
                foreach (var tickerTapeItem in rightTickersTapeCache)
                    RemoveController(tickerTapeItem);
                foreach (var x in dataProvidersCache)
                    x.Dispose();
            }
            base.Dispose();
        }

        /// <summary>
        /// Ties the loop to visibility. A visible tape with tickers starts refreshing, and a hidden
        /// tape cancels its loop.
        /// </summary>
        protected override void UpdateVisibility()
        {
            base.UpdateVisibility();

            if (Visible)
            {
                if (!IsEmpty) 
                    StartUpdateTask();
            }
            else
            {
                StopUpdateTask();
            }
        }

        internal void ShowTickerTapeSettingScreen()
        {
            // Sends the change types as their EnumMember strings, the current symbols, and a
            // callback. The callback replaces everything and sets ChangeType before AddTickers
            // because new controllers capture it.
            Application.Instance.SendCommand(new ApplicationCommandOpenPlugin
            {
                Name = "TickerTapeSettingsScreenPlugin",
                Marker = "ID",
                Parameters = new PluginParameters()
                    .Add("AvailableSymbolItemChangeTypes", GetAvailableSymbolItemChangeTypes())
                    .Add("Symbols", dataProvidersCache.Select(dp => dp.Symbol).ToArray())
                    .Add("SelectedSymbolItemChangeType", ChangeType.GetEnumMember())
                    .Add("CALLBACK", new Action<IEnumerable<Symbol>, string>((symbols, selectedMode) =>
                    {
                        ClearAll();
                        ChangeType = Convert(selectedMode);
                        AddTickers(symbols.ToArray());
                    }))
            });
        }

        private void OnClick(string elementId, object args)
        {
            if (IsEmpty)
                ShowTickerTapeSettingScreen();
        }

        /// <summary>
        /// Under the lock, creates a provider and a left controller for each symbol, plus a clone
        /// when the tape is animated.
        /// </summary>
        private void AddTickers(params Symbol[] symbols)
        {
            lock (tickersLock)
            {
                foreach (var symbol in symbols)
                {
                    var dataProvider = new TickerTapeSymbolItemDataProvider(symbol);
                    dataProvidersCache.Add(dataProvider);

                    leftTickersTapeCache.Add(CreateController(dataProvider, LEFT_TICKERS_LIST_ID));
                    if (IsAnimated)
                        rightTickersTapeCache.Add(CreateController(dataProvider, RIGHT_TICKERS_LIST_ID));
                }
            }

            // Reflects only this call's array. An empty array marks the tape empty even if tickers
            // remain, so callers either clear first or skip empty arrays.
            IsEmpty = symbols?.Length == 0;

            if (Visible)
            {
                if (!IsEmpty) 
                    StartUpdateTask();

                // With no tickers the loop will not run. One background measurement therefore lets
                // RecalculateBounds switch animation off once the list has shrunk.
                if (IsEmpty && IsAnimated)
                {
                    Task.Factory.StartNew(() =>
                    {
                        RecalculateBounds();
                    });
                }
            }
        }

        /// <summary>
        /// Stops the loop before disposing anything. IsAnimated is left unchanged: the right list
        /// is emptied, but its element stays.
        /// </summary>
        private void ClearAll()
        {
            StopUpdateTask();

            lock (tickersLock)
            {
                foreach (var tickerTapeItem in leftTickersTapeCache)
                    RemoveController(tickerTapeItem);

                RemoveRightTickerItems();

                foreach (var x in dataProvidersCache)
                    x.Dispose();

                dataProvidersCache.Clear();
                leftTickersTapeCache.Clear();
            }

            IsEmpty = true;
        }

        private void StartUpdateTask()
        {
            // The source is captured once, so this loop keeps its own token after StopUpdateTask
            // replaces cts.
            var source = cts;
            lock (tickersLock)
            {
                // A repeated call with the same source returns here, so only one loop runs per
                // source.
                if (runningUpdateSource == source)
                    return;
                runningUpdateSource = source;
            }
            var token = source.Token;
            Task.Factory.StartNew(() =>
            {
                while (!token.IsCancellationRequested)
                {
                    try
                    {
                        // The count is read outside the lock, and a pass with no providers is
                        // skipped.
                        if (dataProvidersCache.Count == 0)
                            continue;

                        lock (tickersLock)
                        {
                            foreach (var tickerTapeItem in leftTickersTapeCache)
                                tickerTapeItem.UpdateValues();

                            // Cancellation is checked between the left and right passes and again
                            // before measuring. A stopped loop therefore does no more HTML work
                            // beyond the list it is on.
                            if (IsAnimated)
                            {
                                if (token.IsCancellationRequested)
                                    break;

                                foreach (var tickerTapeItem in rightTickersTapeCache)
                                    tickerTapeItem.UpdateValues();
                            }
                        }

                        if (token.IsCancellationRequested)
                            break;

                        // Runs outside the lock, because the IsAnimated setter takes the lock
                        // itself.
                        RecalculateBounds();
                        Thread.Sleep(UPDATE_ITEMS_DELAY_MS);
                    }
                    catch (Exception ex)
                    {
                        // Errors are logged and the loop continues. Only cancellation ends it.
                        Core.Instance.Loggers.Log(ex, "Ticker tape: update items");
                    }
                }
            });
        }

        private void StopUpdateTask()
        {
            // A replaced source is what lets a later StartUpdateTask get past its duplicate check.
            cts?.Cancel();
            cts = new CancellationTokenSource();
        }

        private void RecalculateBounds()
        {
            try
            {
                // Blocks on both bounds requests. If either result is not a Rectangle, nothing
                // changes.
                var midBlockBounds = BindedObject.GetHtmlValue(MID_BLOCK_ID, HtmlGetValueAction.GetActualBounds).Result;
                var leftRect = BindedObject.GetHtmlValue(LEFT_TICKERS_LIST_ID, HtmlGetValueAction.GetActualBounds).Result;
                if (leftRect is Rectangle leftBounds)
                {
                    if (midBlockBounds is Rectangle midBounds)
                    {
                        // The tape animates when the left list is wider than the middle block
                        // minus 10 px. With a middle width of 800, a 795 px list animates and a
                        // 790 px list does not. A zero-width middle block never animates.
                        IsAnimated = midBounds.Width > 0 && leftBounds.Width > (midBounds.Width - 10);
                        if (IsAnimated)
                        {
                            // Integer division gives one second per 50 px. A 1200 px list scrolls
                            // in 24 s, with tape set to 1198 px and tapeIn set to (1200+3)*2 =
                            // 2406 px.
                            int durationSec = leftBounds.Width / 50;
                            BindedObject.UpdateHtml(TAPE_ID, HtmlAction.SetStyles, $"width:{leftBounds.Width - 2}px");
                            BindedObject.UpdateHtml(TAPE_IN_ID, HtmlAction.SetStyles, $"width:{(leftBounds.Width + 3) * 2}px; animation-duration: {durationSec}s;");
                        }
                        else
                        {
                            // Empty styles clear the widths and the duration that were set while
                            // animated.
                            BindedObject.UpdateHtml(TAPE_ID, HtmlAction.SetStyles, string.Empty);
                            BindedObject.UpdateHtml(TAPE_IN_ID, HtmlAction.SetStyles, string.Empty);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "Ticker tape: recalulate bounds");
            }
        }

        /// <summary>
        /// Called only from the IsAnimated setter, inside the lock, after the right list element
        /// has been inserted.
        /// </summary>
        private void CreateRightTickerItems()
        {
            foreach (var dataProvider in dataProvidersCache)
                rightTickersTapeCache.Add(CreateController(dataProvider, RIGHT_TICKERS_LIST_ID));
        }

        /// <summary>
        /// Disposes and forgets the clones but leaves the right list element in place.
        /// </summary>
        private void RemoveRightTickerItems()
        {
            foreach (var tickerTapeItem in rightTickersTapeCache)
                RemoveController(tickerTapeItem);

            rightTickersTapeCache.Clear();
        }

        /// <summary>
        /// Each controller gets the current ChangeType. It is initialized and populated before
        /// being returned for caching.
        /// </summary>
        private TickerTapeSymbolItemViewController CreateController(TickerTapeSymbolItemDataProvider dataProvider, string parentId)
        {
            var controller = new TickerTapeSymbolItemViewController(BindedObject, dataProvider, ChangeType, "tickerItem", parentId);
            controller.Initialize();
            controller.Populate();
            return controller;
        }

        private void RemoveController(TickerTapeSymbolItemViewController controller)
        {
            controller.Dispose();
        }

        /// <summary>
        /// Returns the display strings in declaration order: "Relative change, %" then "Absolute
        /// change".
        /// </summary>
        private string[] GetAvailableSymbolItemChangeTypes()
        {
            return Enum.GetValues(typeof(TickerTapeSymbolItemChangeType)).Cast<TickerTapeSymbolItemChangeType>().Select(e => e.GetEnumMember()).ToArray();
        }

        /// <summary>
        /// Compares the string exactly with each EnumMember value. No match, a null string or an
        /// error falls back to RelativeChange.
        /// </summary>
        private TickerTapeSymbolItemChangeType Convert(string selectedMode)
        {
            try
            {
                var symbolItemTypes = Enum.GetValues(typeof(TickerTapeSymbolItemChangeType)).Cast<TickerTapeSymbolItemChangeType>().ToList();
                foreach (var type in symbolItemTypes)
                {
                    if (type.GetEnumMember().Equals(selectedMode))
                        return type;
                }
            }
            catch (Exception ex)
            {
                Core.Instance.Loggers.Log(ex, "Ticker tape controller:");
            }

            return TickerTapeSymbolItemChangeType.RelativeChange;
        }
    }
}
