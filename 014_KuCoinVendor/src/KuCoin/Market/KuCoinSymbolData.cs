/*
 * Keeps the per-symbol market data state: the active subscription types, the Level 2 book builder,
 * and the latest quote, snapshot, mark, index and funding values. Each Update overload stores the
 * new value and returns whether it differs from the stored one in the fields it compares, so a
 * caller can skip unchanged data. Funding data is initialized on the first Funding subscription
 * for futures symbols. Clear cancels the book builder and drops the cached values and
 * subscriptions.
 */
using System.Collections.Generic;

namespace KuCoin.Market
{
    internal class KuCoinSymbolData : KuCoin.IFundingSymbolInfo
    {
        // Keeps track of the symbol
        private KuCoinSymbol symbol;
        
        // all subscription types of the symbol
        private readonly HashSet<KuCoin.KuCoinSubscriptionType> subscriptions;
        
        // underlying Level2 orderbook 
        private KuCoin.KuCoinLevel2Builder level2Builder;
        
        // all quote properties
        private KuCoin.KuCoinQuote lastQuote;
        
        // all snapshot properties
        private KuCoin.KuCoinSnapshot lastSnapshot;
        
        // all mark price  properties
        private KuCoin.KuCoinMarkPrice mark;
        
        // all index price  properties
        private KuCoin.KuCoinIndexPrice index;
        
        // all funding properties (funding rate , funding rate time)
        private KuCoinFundingItem fundingItem;

        // symbol object
        public KuCoinSymbol Symbol
        {
            get { return this.symbol; }
            private set { this.symbol = value; }
        }

        /// <summary>
        /// Counts distinct subscription types, since the set ignores repeated adds.
        /// </summary>
        public int Count
        {
            get { return this.subscriptions.Count; }
        }

        public KuCoin.KuCoinLevel2Builder Level2Builder
        {
            get { return this.level2Builder; }
            private set { this.level2Builder = value; }
        }
        
        public KuCoin.KuCoinQuote LastQuote
        {
            get { return this.lastQuote; }
            private set { this.lastQuote = value; }
        }


        public KuCoin.KuCoinSnapshot LastSnapshot
        {
            get { return this.lastSnapshot; }
            private set { this.lastSnapshot = value; }
        }

        public KuCoin.KuCoinMarkPrice Mark
        {
            get { return this.mark; }
            private set { this.mark = value; }
        }

        public KuCoin.KuCoinIndexPrice Index
        {
            get { return this.index; }
            private set { this.index = value; }
        }

        public KuCoinFundingItem FundingItem
        {
            get { return this.fundingItem; }
            private set { this.fundingItem = value; }
        }

        /// <summary>
        /// FundingSymbol type for funding informations 
        /// </summary>
        public KuCoinSymbol FundingSymbol => this.Symbol;

        /// <summary>
        /// The funding item is created in the constructor and nothing shown here resets it, so this
        /// is never null.
        /// </summary>
        public KuCoin.KuCoinFundingInfo FundingInfo => this.FundingItem;


        public KuCoinSymbolData(KuCoinSymbol symbol, KuCoin.KuCoinBroker broker)
        {
            this.Symbol = symbol;
        this.Level2Builder = new KuCoin.KuCoinLevel2Builder(symbol, broker);
            this.subscriptions = new HashSet<KuCoin.KuCoinSubscriptionType>();
        this.FundingItem = new KuCoinFundingItem();
        }
        /// <summary>
        /// check if the subscription have exist inside the symbol data
        /// </summary>
        /// <param name="subjectType">subscription type (limit , quotes , snapshot, mark, index)</param>
        /// <returns>true=> exist / false=>does not exist</returns>
        internal bool HasSubscription(KuCoin.KuCoinSubscriptionType subjectType) 
        {
            return this.subscriptions.Contains(subjectType);
        }


        internal void AddSubscription(KuCoin.KuCoinSubscriptionType subjectType)
        {
        // Funding data is initialized only while the funding item is not yet valid and only for
        // futures symbols; other symbols still get the Funding subscription recorded, with an
        // uninitialized item.
        if (subjectType == KuCoin.KuCoinSubscriptionType.Funding && !this.FundingItem.IsValid)
        {
            KuCoinFuturesSymbol returnValue = this.Symbol as KuCoinFuturesSymbol;
            if (returnValue != null)
            {
                this.FundingItem.Initialize(returnValue);
            }
        }
            // Adding a type that is already present leaves the set unchanged.
            this.subscriptions.Add(subjectType); // add the subscription to symbol object
        }

        internal void RemoveSubscription(KuCoin.KuCoinSubscriptionType subjectType)
        {
            // The Level 2 builder and cached values are kept when a subscription is removed, and
            // removing an absent type does nothing.
            this.subscriptions.Remove(subjectType);
        }

        /// <summary>
        /// Update last quote 
        /// </summary>
        internal bool Update(KuCoin.KuCoinQuote quote)
        {
            // True on the first quote or when any best bid or ask price or size differs. The new
            // quote is stored either way, so unchanged values return false but still replace the
            // instance.
            bool result = this.LastQuote == null
                || this.LastQuote.BestBidSize != quote.BestBidSize
                || this.LastQuote.BestAskSize != quote.BestAskSize
                || this.LastQuote.BestAsk != quote.BestAsk
                || this.LastQuote.BestBid != quote.BestBid;

            this.LastQuote = quote;
            return result;
        }


        /// <summary>
        /// Update latest Snapshot
        /// </summary>
        internal bool Update(KuCoin.KuCoinSnapshot snapshot)
        {
            
            // Compares only ChangePerc, Low24, High24, Volume and VolumeVal; a snapshot that
            // differs only in other fields returns false but is still stored.
            bool result = this.LastSnapshot == null
                || this.LastSnapshot.ChangePerc != snapshot.ChangePerc
                || this.LastSnapshot.Low24 != snapshot.Low24
                || this.LastSnapshot.High24 != snapshot.High24
                || this.LastSnapshot.Volume != snapshot.Volume
                || this.LastSnapshot.VolumeVal != snapshot.VolumeVal;
            this.LastSnapshot = snapshot;

            
            return result;
        }

        /// <summary>
        /// Update latest mark price
        /// </summary>
        internal bool Update(KuCoin.KuCoinMarkPrice mark)
        {

            // Only MarkPrice is compared; a stored mark of 10 and a new one of 10 returns false.
            bool result = this.Mark == null
                || this.Mark.MarkPrice != mark.MarkPrice;
            this.Mark = mark;


            return result;
        }

        /// <summary>
        /// Update latest index price
        /// </summary>
        internal bool Update(KuCoin.KuCoinIndexPrice index)
        {
            bool result = this.Index == null
                || this.Index.IndexPrice != index.IndexPrice;
            this.Index = index;

            return result;
        }
        /// <summary>
        /// Update latest funding informations
        /// </summary>
        internal bool Update(KuCoin.KuCoinFundingInfo funding)
        {
            // Change detection is left to the funding item's own Update.
            return this.FundingItem.Update(funding);
        }


        public void Clear()
        {
            this.Level2Builder?.Cancel();
            // After Clear the builder is null, so later Level 2 calls through this object need a
            // null check; the symbol and funding item are kept.
            this.Level2Builder = null;
            this.LastQuote = null;
            this.LastSnapshot = null;
            this.Index = null;
            this.Mark = null;
            this.subscriptions.Clear();
        }

    }

}
