namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A message a vendor pushed (Vendor.NewMessage), with the key of the vendor that pushed it where one is named.</summary>
public class VendorEventArgs : EventArgs
{
    public string VendorKey { get; }
    public Message Message { get; }

    public VendorEventArgs(Message message)
    {
        this.Message = message;
    }

    public VendorEventArgs(string vendorKey, Message message)
    {
        this.VendorKey = vendorKey;
        this.Message = message;
    }
}
