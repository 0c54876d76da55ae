/*
 * Quote generator that takes its data from another Vendor instance. The constructor subscribes the
 * symbol on that vendor for level 2, level 1, last trade and mark price. Dispose removes the same
 * four subscriptions before running the base cleanup.
 */
using System;
using System.Runtime.CompilerServices;
using EmulatorBasedHelper;
using PriceLevelItem = EmulatorBasedHelper.PriceLevelItem;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

namespace TradingEmulator.TradingSimulationWithExternalSorce
{
    internal class QuoteGeneratorViaVendor : TradingSimulationWithExternalSorce.QuoteGeneratorFromExternalSource
    {
        /// <summary>
        /// Kept so that Dispose can unsubscribe from the vendor it subscribed to.
        /// </summary>
        private readonly Vendor vendor;

        public QuoteGeneratorViaVendor(Vendor vendor, MessageSymbol messageSymbol, Action<MessageQuote> pushNewMessageQuote, Action<DomWrapper> pushDom) : base(messageSymbol, pushNewMessageQuote, pushDom)
        {
            this.vendor = vendor;
            this.vendor.SubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.Level2));
            this.vendor.SubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.Level1));
            this.vendor.SubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.LevelLast));
            this.vendor.SubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.MarkPrice));
        }

        /// <summary>
        /// Unsubscribes the four types in the order they were subscribed, then calls the base
        /// Dispose.
        /// </summary>
        public override void Dispose()
        {
            vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.Level2));
            vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.Level1));
            vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.LevelLast));
            vendor.UnSubscribeSymbol(new SubscribeQuotesParameters(MessageSymbol.Id, SubscribeQuoteType.MarkPrice));
            base.Dispose();
        }
    }
}
