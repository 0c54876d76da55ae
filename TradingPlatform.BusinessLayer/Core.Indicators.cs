namespace TradingPlatform.BusinessLayer;

public sealed partial class Core
{
    private IndicatorsManager indicators;
    private CustomSessionsManager customSessions;

    /// <summary>The registry of the indicators of the program's parts and the core's built-in ones.</summary>
    public IndicatorsManager Indicators => this.indicators ??= new IndicatorsManager();

    /// <summary>The sessions templates the user keeps.</summary>
    public CustomSessionsManager CustomSessions => this.customSessions ??= new CustomSessionsManager();
}
