namespace TradingPlatform.PresentationLayer
{
    /// <summary>The stages WorkspacesManager goes through: created, initialized (window factory found), workspaces loaded.</summary>
    internal enum WorkspacesManagerState
    {
        NotInitialized,
        Initialized,
        Loaded,
    }
}
