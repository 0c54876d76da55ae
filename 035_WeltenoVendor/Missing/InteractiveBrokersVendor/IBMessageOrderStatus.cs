// An order's status change, as the wrapper's orderStatus passes it.
namespace InteractiveBrokersVendor;

internal sealed class IBMessageOrderStatus : IBMessage
{
    public readonly int OrderId;
    public readonly string Status;
    public readonly decimal Filled;
    public readonly decimal Remaining;
    public readonly double AvgFillPrice;
    public readonly long PermId;
    public readonly int ParentId;
    public readonly double LastFillPrice;
    public readonly int ClientId;
    public readonly string WhyHeld;
    public readonly double MktCapPrice;

    public IBMessageOrderStatus(int orderId, string status, decimal filled, decimal remaining, double avgFillPrice, long permId, int parentId,
        double lastFillPrice, int clientId, string whyHeld, double mktCapPrice)
    {
        OrderId = orderId;
        Status = status;
        Filled = filled;
        Remaining = remaining;
        AvgFillPrice = avgFillPrice;
        PermId = permId;
        ParentId = parentId;
        LastFillPrice = lastFillPrice;
        ClientId = clientId;
        WhyHeld = whyHeld;
        MktCapPrice = mktCapPrice;
    }
}
