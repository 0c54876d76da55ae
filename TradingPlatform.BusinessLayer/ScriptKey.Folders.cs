namespace TradingPlatform.BusinessLayer;

public sealed partial class ScriptKey
{
    /// <summary>The folders a script is listed under; a script under "Hidden" is not shown to the user.</summary>
    public string[] FoldersHierarchy { get; internal set; } = Array.Empty<string>();
}
