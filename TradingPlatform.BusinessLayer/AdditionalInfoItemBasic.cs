namespace TradingPlatform.BusinessLayer;

/// <summary>An additional info item holding a plain value (the value sources of alerts read it).</summary>
public class AdditionalInfoItemBasic : AdditionalInfoItem
{
}
