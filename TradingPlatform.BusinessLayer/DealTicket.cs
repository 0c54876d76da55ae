namespace TradingPlatform.BusinessLayer;

/// <summary>A notice shown to the user (an order rejected, a new version, a licence restriction...), with an action to open.</summary>
public partial class DealTicket
{
    public string Id { get; } = Guid.NewGuid().ToString();
    public string Header { get; set; }
    public string Description { get; set; }
    public DealTicketType Type { get; set; }
    public DateTime DateTime { get; set; } = DateTime.UtcNow;
    public string ConnectionId { get; set; }
    public bool Read { get; set; }

    /// <summary>What clicking the notice does (nothing where none).</summary>
    public Action CustomAction { get; set; }

    public override string ToString() => $"{this.Header}: {this.Description}";
}
