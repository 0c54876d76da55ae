namespace TradingPlatform.BusinessLayer;

/// <summary>The kind of use a licence check is about (the licence error names it).</summary>
public enum LicenceType
{
    General,
    Trade,
}
