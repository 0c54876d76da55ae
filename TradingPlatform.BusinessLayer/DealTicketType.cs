namespace TradingPlatform.BusinessLayer;

/// <summary>Kind of a notice for the user.</summary>
public enum DealTicketType
{
    Info,
    Refuse,
    Warning,
    Alert,
    Information = Info,
    ConnectionError,
    Licence,
    NewVersion,
    UpdateVersion,
    // the notification center's kinds (046): order states, trading requests, trading signals
    Default,
    Open,
    Closed,
    TakeProfit,
    StopLoss,
    TradingRequestSent,
    TradingRequestExecuted,
    TradingRequestRejected,
    TradingSignalHit,
}
