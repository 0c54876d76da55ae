namespace TradingPlatform.BusinessLayer;

/// <summary>Whether the user has seen a deal ticket in the notification center.</summary>
public enum DealTicketState
{
    Unread,
    Read,
}
