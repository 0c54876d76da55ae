namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines container of applications that can be stored and re-created for different needs.
    /// </summary>
    public interface IWorkspace
    {
        /// <summary>
        /// Plugins that specified workspace contains.
        /// </summary>
        IPlugin[] Plugins { get; }

        /// <summary>
        /// Workspace identifier.
        /// </summary>
        string Id { get; }

        /// <summary>
        /// Workspace display name.
        /// </summary>
        string Name { get; }
    }
}
