namespace TradingPlatform.BusinessLayer;

/// <summary>Where a request wants bars cut at session borders: by the processor itself, or at the vendor's session boundaries.</summary>
public enum NewBarOnSessionBoundaryType
{
    None,
    SessionBoundary,
    OnSessionChange = SessionBoundary, // the chart model's name
    // the TPO chart's name
    Close = 10,
}
