namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Stand-in for the string holder CCustomHotkeysParameters (its texts are absent): each member is a marker made from its name.</summary>
    internal static class CCustomHotkeysParameters
    {
        public const string ScriptInfoKey = "{CCustomHotkeysParameters.ScriptInfoKey}";
        public const string SelectedWorkspaceName = "{CCustomHotkeysParameters.SelectedWorkspaceName}";
    }
}
