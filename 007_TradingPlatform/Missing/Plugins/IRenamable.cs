namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>Something the rename dialogs rename: its name and the check of a new name (the host's workspaces,
    /// templates, panels' own items).</summary>
    public interface IRenamable
    {
        string Name { get; set; }

        /// <summary>Whether the name may be used; where not, error holds why.</summary>
        bool IsNameAllowed(string s, ref string error);
    }
}
