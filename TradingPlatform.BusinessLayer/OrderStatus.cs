namespace TradingPlatform.BusinessLayer;

/// <summary>State of an order.</summary>
public enum OrderStatus
{
    Opened,
    PartiallyFilled,
    Filled,
    Cancelled,
    Refused,
    Inactive,
    Unspecified,
    Rejected = Refused,
    None = Unspecified,
    Open = Opened,
    Unknown = Unspecified,
    PartlyFilled = PartiallyFilled,
    PartialFilled = PartiallyFilled, // the copy-trading panel's name (lct)
    Created = Opened, // the notification center's name (046)
}
