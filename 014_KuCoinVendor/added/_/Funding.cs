namespace 냬
{
    /// <summary>A funding record (the contract, DerivativeFundingRate, FundingData): what the funding poller and watcher
    /// hand on; the contract's own funding interface.</summary>
    internal interface IFundingRecord : global::KuCoinVendor.Internal.IFundingInfo
    {
    }

    /// <summary>A perpetual contract the funding poller and watcher keep: the contract and its last known funding,
    /// seeded from the contract.</summary>
    internal class FundingSubscription
    {
        public FundingSubscription(납.FundingContract symbol)
        {
            this.FundingSymbol = symbol;
            this.FundingInfo.Update(symbol);
        }

        public 납.FundingContract FundingSymbol { get; }

        public global::KuCoinVendor.API.DerivativeExchange.DerivativeFundingRate FundingInfo { get; } = new();
    }
}

namespace 납
{
    /// <summary>The futures contract (the part's FuturesContract) as the funding files and DerivativeFundingRate name it.</summary>
    internal class FundingContract : global::KuCoinVendor.Futures.FuturesContract, 냬.IFundingRecord
    {
    }

    /// <summary>One contract's funding as fetched again by the funding watcher; its value is the contract's funding rate.</summary>
    internal class ContractFunding : FundingContract
    {
        public double? Value
        {
            get => this.FundingRate;
            set => this.FundingRate = value;
        }
    }
}
