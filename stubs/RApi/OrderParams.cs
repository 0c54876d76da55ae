// Stand-in for the R|API order parameters (com.prideren.rapi.OrderParams, ModifyOrderParams, BracketParams): what an
// order placement or change carries.
using System.Collections.Generic;

namespace com.prideren.rapi
{
    public class OrderParams
    {
        public object Context { get; set; }
        public AccountInfo Account { get; set; }
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public string OrderType { get; set; }
        public string BuySellType { get; set; }
        public int Qty { get; set; }
        public double Price { get; set; } = double.NaN;
        public double TriggerPrice { get; set; } = double.NaN;
        public string Duration { get; set; }
        public string UserMsg { get; set; }
        public string TradeRoute { get; set; }
        public string EntryType { get; set; }
        public bool TrailingStop { get; set; }
        public int TrailByPriceId { get; set; }
        public int TrailByTicks { get; set; }

        // Trigger of a touched order: the symbol/exchange watched, the price watched and how it is compared.
        public string TriggerExchange { get; set; }
        public string TriggerSymbol { get; set; }
        public CmpOperator TriggerCmpOperator { get; set; }
        public int TriggerPriceId { get; set; }

        // "yes" sends the order on as a market order when the exchange rejects it.
        public string ToMarketOnReject { get; set; }

        // Cancel after a number of seconds, or at a time given as seconds since the Unix epoch plus microseconds.
        public bool CancelAfterFlag { get; set; }
        public int CancelAfter { get; set; }
        public bool CancelSsboeFlag { get; set; }
        public int CancelSsboe { get; set; }
        public bool CancelUsecsFlag { get; set; }
        public int CancelUsecs { get; set; }
    }

    public class ModifyOrderParams
    {
        public object Context { get; set; }
        public AccountInfo Account { get; set; }
        public string OrderNum { get; set; }
        public string Exchange { get; set; }
        public string Symbol { get; set; }
        public string OrderType { get; set; }
        public string Duration { get; set; }
        public string EntryType { get; set; }
        public string UserMsg { get; set; }
        public int Qty { get; set; }
        public bool QtyFlag { get; set; }
        public double Price { get; set; } = double.NaN;
        public double TriggerPrice { get; set; } = double.NaN;
        public string TriggerExchange { get; set; }
        public string TriggerSymbol { get; set; }
        public int TrailByTicks { get; set; }
        public bool TrailByTicksFlag { get; set; }
    }

    /// <summary>One tier of a bracket: a quantity and its distance in ticks from the fill.</summary>
    public class BracketTier { public int Qty { get; set; } public int Ticks { get; set; } }

    public class BracketParams
    {
        public string BracketType { get; set; }
        public string OrderOperationType { get; set; }
        public bool TrailingStop { get; set; }
        public int TrailByPriceId { get; set; }
        public List<BracketTier> Targets { get; } = new();
        public List<BracketTier> Stops { get; } = new();
    }
}
