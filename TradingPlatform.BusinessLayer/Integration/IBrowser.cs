namespace TradingPlatform.BusinessLayer.Integration;

/// <summary>A browser window of the platform (the host's web-browser panel) as <see cref="IBrowserFactory"/> gives it.</summary>
public partial interface IBrowser
{
}
