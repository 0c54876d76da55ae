/*
 * Market vendor for spot crypto symbols. Its constructor wires OnOrderBook to the REST client, so
 * each order book that arrives is pushed as a DOM quote. History requests fetch kline bars for as
 * many whole periods as lie between the start and now, and split the work when that exceeds 2000.
 * Symbol messages derive lot and tick steps from the symbol's precisions and add info entries for
 * state, minimum order value and, when present, maker and taker fees. Subscriptions pass to the
 * base only for symbols found in 냻너.
 */
using 낣;
using 낰;

namespace 낰;

using System.Linq;
using HuobiGlobalFullVendor.API;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Integration;

internal class SpotVendor : MarketVendorBase<낣냿>
{
    private readonly 낰냔 restClient;

    /// <summary>
    /// A new dictionary is built on each access from the base periods plus YEAR1, so the base map
    /// itself stays unchanged.
    /// </summary>
    protected override IDictionary<Period, HuobiGlobalPeriod> AllowedPeriods =>
        new Dictionary<Period, HuobiGlobalPeriod>(base.AllowedPeriods) { [Period.YEAR1] = HuobiGlobalPeriod.Year1 };

    public SpotVendor(낰냔 client)
        : base(client)
    {
        restClient = client;
        // OnOrderBook is wrapped in 낰넃 and handed to the client's 낿.
        restClient.낿(new 낰넃<낣냿>(OnOrderBook));
    }

    public override HistoryMetadata GetHistoryMetadata(CancellationToken cancelationToken)
    {
        var result = new HistoryMetadata();
        result.AllowedAggregations = new[] { a.az.냷(), a.az.냌() };
        // The advertised periods are the same keys used by AllowedPeriods, YEAR1 included.
        result.AllowedPeriodsHistoryAggregationTime = AllowedPeriods.Keys.ToArray();
        result.AllowedHistoryTypesHistoryAggregationTime = new[] { HistoryType.Last };
        result.AllowedHistoryTypesHistoryAggregationTick = new[] { HistoryType.Last };

        return result;
    }

    protected override IList<IHistoryItem> 낿(낣냿 symbol, Period period, HistoryType historyType, DateTime from, DateTime to, CancellationToken token)
    {
        var result = new List<IHistoryItem>();

        // Only Last history is served; any other type returns an empty list.
        if (historyType != HistoryType.Last)
            return result;

        // Count is the number of whole periods from the rounded-up start to now, not to the
        // requested end. For example, hourly bars from 10:00 with now at 13:30 give 3.5, floored
        // to 3.
        var start = from.CeilingTo(period);
        var count = (int)Math.Floor(Decimal.Divide(Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - start.Ticks, period.Ticks));

        // At least one bar is always requested, even when the start lies at or after now.
        if (count <= 0)
            count = 1;

        HuobiKline[] bars;
        {
            // A single request asks for at most 2000 bars.
            var response = restClient.낿(symbol, 낒(period), Math.Min(count, 2000), token, out var errorMessage);

            // A non-empty error is shown to the user as a refused deal ticket, and the caller gets
            // an empty list.
            if (!String.IsNullOrEmpty(errorMessage))
            {
                PushMessage(MessageDealTicket.CreateRefuseDealTicket(errorMessage));
                return result;
            }

            bars = response;
        }

        if (bars.Length == 0)
            return result;

        foreach (HuobiKline item in bars)
            result.Add(낿(item));

        // Beyond 2000 periods, the base overload fills the rest of the range, from start up to the
        // time of the first bar already returned.
        if (count > 2000)
        {
            var rangeFrom = start;
            var rangeTo = result.Count > 0 ? result.First().TimeLeft : to;
            result.AddRange(낿(symbol, period, historyType, rangeFrom, rangeTo, 300, token));
        }

        return result;
    }

    public override MessageSymbolTypes GetSymbolTypes(CancellationToken token)
    {
        var result = new MessageSymbolTypes();
        result.SymbolTypes = new[] { SymbolType.Crypto };

        return result;
    }

    protected override HistoryItemBar 낿(HuobiKline bar)
    {
        var item = base.낿(bar);
        // The base conversion is kept, and QuoteAssetVolume is set from the bar's Volume.
        item.QuoteAssetVolume = bar.Volume;

        return item;
    }

    public override void SubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        // Symbols not found in 냻너 are ignored without any message.
        if (!냻너.TryGetValue(parameters.SymbolId, out _))
            return;

        base.SubscribeSymbol(parameters);
    }

    public override void UnSubscribeSymbol(SubscribeQuotesParameters parameters)
    {
        // Same guard as SubscribeSymbol, so unknown symbols never reach the base.
        if (!냻너.TryGetValue(parameters.SymbolId, out _))
            return;

        base.UnSubscribeSymbol(parameters);
    }

    private void OnOrderBook(낣냿 symbol, HuobiOrderBook orderBook)
    {
        var quote = new DOMQuote(symbol.UniqueSymbolId, orderBook.Time);
        // The first and second elements of each level are passed on for its entry, and each entry
        // takes the quote's time.
        quote.Asks = orderBook.Asks.Select(level => 낿(QuotePriceType.Ask, symbol, level[0], level[1], quote.Time)).ToList();
        quote.Bids = orderBook.Bids.Select(level => 낿(QuotePriceType.Bid, symbol, level[0], level[1], quote.Time)).ToList();
        PushMessage(quote);
    }

    protected override MessageSymbol 낿(낣냿 symbol)
    {
        // For example, an AmountPrecision of 4 gives a lot step of 0.0001, which also serves as
        // the notional step. The tick below works the same way from PricePrecision, so 2 gives
        // 0.01.
        var lotStep = Math.Pow(10, -symbol.AmountPrecision);
        var message = new MessageSymbol(symbol.UniqueSymbolId)
        {
            Name = $"{symbol.BaseCurrency.ToUpper()}{a.az.냊()}{symbol.QuoteCurrency.ToUpper()}",
            ExchangeId = a.az.낳(),
            DeltaCalculationType = DeltaCalculationType.AggressorFlag,
            SymbolType = SymbolType.Crypto,
            Description = $"{symbol.BaseCurrency.ToUpper()}{a.az.냛()}{symbol.QuoteCurrency.ToUpper()}",
            HistoryType = HistoryType.Last,
            QuotingCurrencyAssetID = symbol.QuoteCurrency,
            ProductAssetId = symbol.BaseCurrency,
            LotStep = lotStep,
            NotionalValueStep = lotStep,
            LotSize = 1,
            MinLot = symbol.MinOrderAmount,
            MaxLot = symbol.MaxOrderAmount,
            VariableTickList = new List<VariableTick>()
            {
                new VariableTick(Math.Pow(10, -symbol.PricePrecision), 1),
            },
            AllowCalculateRealtimeChange = false,
            AllowCalculateRealtimeTicks = false,
            AllowCalculateRealtimeVolume = false,
            AllowAbbreviatePriceByTickSize = true,
            SymbolAdditionalInfo = new List<AdditionalInfoItem>
            {
                new AdditionalInfoItem()
                {
                    // Shows the symbol's state. A second entry shows the minimum order value
                    // followed by the upper-cased quote currency.
                    GroupInfo = a.az.낧(),
                    Id = a.az.냲(),
                    NameKey = loc.key(a.az.냲()),
                    ToolTipKey = loc.key(a.az.냲()),
                    DataType = ComparingType.text,
                    Value = symbol.State.GetEnumMember(),
                    Hidden = false,
                    SortIndex = 0
                },
                new AdditionalInfoItem()
                {
                    GroupInfo = a.az.낧(),
                    Id = a.az.넂(),
                    NameKey = a.az.넂(),
                    ToolTipKey = a.az.냏(),
                    DataType = ComparingType.text,
                    Value = $"{symbol.MinOrderValue}{a.az.널()}{symbol.QuoteCurrency.ToUpper()}",
                    Hidden = false,
                    SortIndex = 100
                },
            },
        };

        // Fee entries are added only when the symbol has fee data.
        if (symbol.Fee is not null && message.SymbolAdditionalInfo is not null)
        {
            // The fee is turned into a percentage, so a MakerFee of 0.001 shows as 0.1 followed by
            // the a.az.넅 suffix.
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                GroupInfo = a.az.낧(),
                Id = a.az.냢(),
                NameKey = a.az.냙(),
                ToolTipKey = a.az.냢(),
                DataType = ComparingType.text,
                Value = $"{(double)symbol.Fee.MakerFee * 100}{a.az.넅()}",
                Hidden = false,
                SortIndex = 100,
            });
            
            message.SymbolAdditionalInfo.Add(new AdditionalInfoItem
            {
                GroupInfo = a.az.낧(),
                Id = a.az.냑(),
                NameKey = a.az.나(),
                ToolTipKey = a.az.냑(),
                DataType = ComparingType.text,
                Value = $"{(double)symbol.Fee.TakerFee * 100}{a.az.넅()}",
                Hidden = false,
                SortIndex = 100,
            });
        }

        return message;
    }

    protected override MessageAsset 낒(낣냿 symbol)
        => 낿(symbol.BaseCurrency);

    protected override MessageAsset 낭(낣냿 symbol)
        => 낿(symbol.QuoteCurrency);

    /// <summary>
    /// Returns a fresh spot balance calculator on every call, whatever the symbol or account.
    /// </summary>
    internal override IBalanceCalculator 낿(Symbol symbol, Account account)
        => new HuobiSpotBalanceCalculator();
}
