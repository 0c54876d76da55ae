namespace TradingPlatform.BusinessLayer;

/// <summary>
/// The notices for the user (046's notification center and its pop-ups): every deal ticket pushed to the core (the
/// host's own, the connections' vendor notices, the ones the notification center makes of requests, order states and
/// trading signals), and the answers to the trading requests of every connection.
/// </summary>
public sealed partial class Core
{
    /// <summary>A deal ticket was pushed (<see cref="PushDealTicket(DealTicket)"/>).</summary>
    public event Action<DealTicket> DealTicketReceived;

    /// <summary>The vendor of a connection answered a trading request (the sender is the connection).</summary>
    public event EventHandler<PerformedRequestEventArgs> NewPerformedRequest;

    internal void OnNewPerformedRequest(Connection connection, RequestParameters parameters, object result)
        => this.NewPerformedRequest?.Invoke(connection, new PerformedRequestEventArgs(parameters, result));

    /// <summary>Kinds of notices that tell of a failure (kept in the log as errors; the others as information).</summary>
    private static bool IsErrorDealTicket(DealTicketType type)
        => type is DealTicketType.Refuse or DealTicketType.Warning or DealTicketType.Alert or DealTicketType.ConnectionError
            or DealTicketType.Licence or DealTicketType.TradingRequestRejected;
}
