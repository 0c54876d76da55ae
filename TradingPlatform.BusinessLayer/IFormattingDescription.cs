namespace TradingPlatform.BusinessLayer;

/// <summary>A formatting that holds its value and gives its text.</summary>
public interface IFormattingDescription
{
    string GetFormattedData();
}
