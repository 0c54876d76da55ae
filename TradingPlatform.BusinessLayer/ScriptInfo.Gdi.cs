namespace TradingPlatform.BusinessLayer;

public partial class ScriptInfo
{
    /// <summary>How the script came to be (the lookups group scripts by it; None where the registry isn't told).</summary>
    public ScriptCreationType ScriptCreationType { get; internal set; }
}
