// Stands in for the broker socket client library's data classes that 035's InteractiveBrokersVendor names in its
// callbacks and requests; only the members it uses.
namespace IBApi;

public class ContractDetails
{
    public Contract Contract { get; set; } = new();
    public string MarketName { get; set; }
    public double MinTick { get; set; }
    public string LongName { get; set; }
    public string TimeZoneId { get; set; }
}

public class Bar
{
    public Bar(string time, double open, double high, double low, double close, decimal volume, int count, decimal wap)
    {
        Time = time; Open = open; High = high; Low = low; Close = close; Volume = volume; Count = count; WAP = wap;
    }

    public string Time { get; }
    public double Open { get; }
    public double High { get; }
    public double Low { get; }
    public double Close { get; }
    public decimal Volume { get; }
    public int Count { get; }
    public decimal WAP { get; }
}

public class Order
{
    public int OrderId { get; set; }
    public string Action { get; set; }
    public decimal TotalQuantity { get; set; }
    public string OrderType { get; set; }
    public double LmtPrice { get; set; } = double.MaxValue;
    public double AuxPrice { get; set; } = double.MaxValue;
    public string Tif { get; set; }
    public string Account { get; set; }
}

public class OrderState { public string Status { get; set; } }
public class OrderCancel { public string ManualOrderCancelTime { get; set; } }
public class Execution { public string ExecId { get; set; } public string Side { get; set; } public decimal Shares { get; set; } public double Price { get; set; } public int OrderId { get; set; } public string AcctNumber { get; set; } public string Time { get; set; } }
public class ExecutionFilter { public int ClientId { get; set; } public string AcctCode { get; set; } public string Time { get; set; } public string Symbol { get; set; } }
public class TagValue { public TagValue() { } public TagValue(string tag, string value) { Tag = tag; Value = value; } public string Tag { get; set; } public string Value { get; set; } }
public class TickAttrib { public bool CanAutoExecute { get; set; } public bool PastLimit { get; set; } public bool PreOpen { get; set; } }
public class TickAttribBidAsk { }
public class TickAttribLast { }
public class ScannerSubscription { public string ScanCode { get; set; } public string Instrument { get; set; } public string LocationCode { get; set; } }
public class HistoricalTick { public long Time { get; set; } public double Price { get; set; } public decimal Size { get; set; } }
public class HistoricalTickBidAsk { public long Time { get; set; } public double PriceBid { get; set; } public double PriceAsk { get; set; } public decimal SizeBid { get; set; } public decimal SizeAsk { get; set; } }
public class HistoricalTickLast { public long Time { get; set; } public double Price { get; set; } public decimal Size { get; set; } public string Exchange { get; set; } }
public class HistoricalSession { public string StartDateTime { get; set; } public string EndDateTime { get; set; } public string RefDate { get; set; } }
public class PriceIncrement { public double LowEdge { get; set; } public double Increment { get; set; } }
public class NewsProvider { public string ProviderCode { get; set; } public string ProviderName { get; set; } }
public class DeltaNeutralContract { }
public class SoftDollarTier { }
public class FamilyCode { }
public class DepthMktDataDescription { }
public class HistogramEntry { }
