namespace TradingPlatform.BusinessLayer;

/// <summary>
/// Which book a depth request asks for where the exchange also quotes implied prices (the ladder's book-type
/// selector and its level-2 request): None (the plain book), the outright orders only, the implied only, or both.
/// </summary>
public enum ImplicitOrderBookType
{
    None,
    Combined,
    Implied,
    Outright
}
