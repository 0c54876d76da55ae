namespace 낙;

/// <summary>A way of loading one kind of the account's history (trades or orders) for a request's range and symbols.</summary>
internal interface 낙냏<T>
{
    /// <summary>Whether it loads symbol by symbol (handing each symbol's part to the request's callback).</summary>
    bool AllowSingleSymbolLoading { get; }

    IEnumerable<T> 낿(BinanceHistoryLoadingParameters request);
}
