namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A message a vendor pushed (Vendor.NewMessage).</summary>
public class VendorEventArgs : EventArgs
{
    public Message Message { get; }

    public VendorEventArgs(Message message)
    {
        this.Message = message;
    }
}
