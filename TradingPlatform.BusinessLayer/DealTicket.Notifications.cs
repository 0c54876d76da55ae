namespace TradingPlatform.BusinessLayer;

/// <summary>The notification center's reads of a ticket (046): its time and the connection it belongs to.</summary>
public partial class DealTicket : IConnectionBindedObject
{
    /// <summary>When the ticket was made (UTC).</summary>
    public DateTime CreationTime => this.DateTime;
}
