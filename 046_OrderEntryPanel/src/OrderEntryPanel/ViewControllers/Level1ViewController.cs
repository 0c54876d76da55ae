/*
 * Shows a symbol's bid, ask and spread in HTML elements whose ids are built from the controller's
 * element id, and turns clicks on the bid or ask into the set-price command. Quote and day-bar
 * events only mark the view as stale. The outside timer's OnTimerTick call does the actual redraw,
 * so the HTML changes at most once per tick however many quotes arrive. Assigning Symbol moves the
 * event subscriptions from the old symbol to the new one and redraws at once. Dispose detaches
 * from the current symbol.
 */
using System;
using System.Windows.Input;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;

namespace OrderEntryPanel.ViewControllers
{
    /// <summary>
    /// Provides prices of the level 1 - Ask and Bid.
    /// </summary>
    /// <seealso cref="ViewController" />
    /// <seealso cref="ILocalizable" />
    /// <seealso cref="IDisposable" />
    class Level1ViewController : ViewController, ILocalizable
    {
        #region Private fields

        /// <summary>
        /// Price strings longer than this many characters get the CLASS_SMALL class. For example,
        /// "12345.678901" has 12 characters and gets it, while "1.2345" loses it.
        /// </summary>
        private const int CHARS_OVERFLOW_COUNT = 11;
        private const string CLASS_SMALL = "small";

        private Symbol symbol;
        private ICommand setPriceCommand;

        private readonly string bidLabelId;
        private readonly string bidId;
        private readonly string askLabelId;
        private readonly string askId;
        private readonly string spreadId;

        /// <summary>
        /// The quote and day-bar handlers set this, and OnTimerTick clears it, so many events
        /// between two ticks lead to one redraw.
        /// </summary>
        private bool isUpdateRequired;

        #endregion

        #region Properties

        [BindableAttribute("symbol")]
        private Symbol Symbol
        {
            get => symbol;
            set
            {
                // This must run before SetValue, while the field still holds the old symbol;
                // otherwise the handlers would stay attached to the previous instance.
                UnsubscribeSymbol();
                this.SetValue(ref symbol, value);
                SubscribeSymbol();
                UpdatePrices();
            }
        }

        [BindableAttribute("setPriceCommand")]
        public ICommand SetPriceCommand
        {
            get => setPriceCommand;
            set => this.SetValue(ref setPriceCommand, value);
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates new instance of ViewController object.
        /// </summary>
        public Level1ViewController(IHtmlBindable bindedObject, string elementId)
            : base(bindedObject, elementId)
        {
            // Child ids are the element id plus a suffix, for example "panel" becomes "panel:bid",
            // "panel:bid:label" and so on.
            bidLabelId = ElementId + ":bid:label";
            bidId = ElementId + ":bid";
            askLabelId = ElementId + ":ask:label";
            askId = ElementId + ":ask";
            spreadId = ElementId + ":spread";
        }

        #endregion

        protected override void OnPopulate()
        {
            UpdatePrices();
            base.OnPopulate();
        }

        protected override void SubscribeEvents()
        {
            base.SubscribeEvents();

            // Both elements share one handler, and OnClick tells them apart by the element id it
            // receives.
            BindedObject.AddEventHandler(bidId, "onclick", OnClick, true, "value");
            BindedObject.AddEventHandler(askId, "onclick", OnClick, true, "value");
        }

        protected override void UnsubscribeEvents()
        {
            base.UnsubscribeEvents();

            BindedObject.RemoveEventHandler(bidId, "onclick", OnClick);
            BindedObject.RemoveEventHandler(askId, "onclick", OnClick);
        }

        public void OnTimerTick()
        {
            // Without a quote or day bar since the last redraw, the tick does nothing.
            if (!isUpdateRequired)
                return;

            isUpdateRequired = false;
            UpdatePrices();
        }

        /// <summary>
        /// Localizes controller's state.
        /// </summary>
        public void Localize()
        {
            BindedObject.UpdateHtml(bidLabelId, HtmlAction.InnerHtml, loc._("Bid"));

            BindedObject.UpdateHtml(askLabelId, HtmlAction.InnerHtml, loc._("Ask"));
        }

        public override void Dispose()
        {
            UnsubscribeSymbol();

            base.Dispose();
        }

        private void OnClick(string elementId, object args)
        {
            // Any id other than bidId is taken as Ask, which holds because only the bid and ask
            // elements are subscribed.
            var priceType = elementId == bidId ? PriceType.Bid : PriceType.Ask;
            this.TryExecuteCommand(SetPriceCommand, priceType);
        }

        private void SubscribeSymbol()
        {
            // The null guard makes assigning null, or disposing with no symbol, a no-op.
            if (Symbol == null)
                return;

            Symbol.NewQuote += SymbolOnNewQuote;
            Symbol.NewDayBar += SymbolOnNewDayBar;
        }

        private void UnsubscribeSymbol()
        {
            if (Symbol == null)
                return;

            Symbol.NewQuote -= SymbolOnNewQuote;
            Symbol.NewDayBar -= SymbolOnNewDayBar;
        }

        private void SymbolOnNewQuote(Symbol symbol, Quote quote)
        {
            isUpdateRequired = true;
        }

        private void SymbolOnNewDayBar(Symbol symbol, DayBar daybar)
        {
            isUpdateRequired = true;
        }

        private void UpdatePrices()
        {
            FormatPrices(out var bidString, out var askString, out var spreadString);
            BindedObject.UpdateHtml(bidId, HtmlAction.InnerHtml, bidString);
            // CLASS_SMALL is added or removed on every update, so it follows the current length
            // instead of sticking after one long price.
            BindedObject.UpdateHtml(bidId, bidString.Length > CHARS_OVERFLOW_COUNT ? HtmlAction.Add : HtmlAction.Remove, CLASS_SMALL);
            BindedObject.UpdateHtml(askId, HtmlAction.InnerHtml, askString);
            BindedObject.UpdateHtml(askId, askString.Length > CHARS_OVERFLOW_COUNT ? HtmlAction.Add : HtmlAction.Remove, CLASS_SMALL);
            BindedObject.UpdateHtml(spreadId, HtmlAction.InnerHtml, spreadString);
        }

        private void FormatPrices(out string bidString, out string askString, out string spreadString)
        {
            // These defaults cover a missing symbol. With a symbol, bid and ask are always
            // overwritten, but spread only when it is a number.
            bidString = "N/A";
            askString = "N/A";
            spreadString = "N/A";

            if (Symbol == null)
                return;

            var bid = Symbol.Bid;
            var ask = Symbol.Ask;
            var spread = Symbol.Spread;

            bidString = Symbol.FormatPrice(bid);
            askString = Symbol.FormatPrice(ask);
            // A NaN spread keeps "N/A" rather than showing NaN.
            if (!double.IsNaN(spread))
                spreadString = spread.Format(2);
        }
    }
}
