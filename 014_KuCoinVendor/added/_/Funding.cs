namespace 냬
{
    /// <summary>A funding record (the contract, DerivativeFundingRate, FundingData): what the funding poller and watcher
    /// hand on; the contract's own funding interface.</summary>
    internal interface 냬냊 : global::KuCoinVendor.Internal.IFundingInfo
    {
    }

    /// <summary>A perpetual contract the funding poller and watcher keep: the contract and its last known funding,
    /// seeded from the contract.</summary>
    internal class 냬냵
    {
        public 냬냵(납.납낚 symbol)
        {
            this.FundingSymbol = symbol;
            this.FundingInfo.Update(symbol);
        }

        public 납.납낚 FundingSymbol { get; }

        public global::KuCoinVendor.API.DerivativeExchange.DerivativeFundingRate FundingInfo { get; } = new();
    }
}

namespace 납
{
    /// <summary>The futures contract (the part's FuturesContract) as the funding files and DerivativeFundingRate name it.</summary>
    internal class 납낚 : global::KuCoinVendor.Futures.FuturesContract, 냬.냬냊
    {
    }

    /// <summary>One contract's funding as fetched again by the funding watcher; its value is the contract's funding rate.</summary>
    internal class 납냄 : 납낚
    {
        public double? Value
        {
            get => this.FundingRate;
            set => this.FundingRate = value;
        }
    }
}
