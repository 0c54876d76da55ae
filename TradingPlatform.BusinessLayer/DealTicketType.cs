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
}
