namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// Defines the command to remove the workspace from the list. The workspace itself is left.
    /// </summary>    
    public class ApplicationCommandRemoveWorkspace : ApplicationCommand
    {
        /// <summary>
        /// Only removes the entry from the list; the workspace itself stays.
        /// </summary>
        private string _workspaceId;

        /// <summary>
        /// Gets the command description. 
        /// </summary>
        /// <remarks> For further information see <see cref="ApplicationCommandType.RemoveWorkspace"/> description.</remarks>
        public override ApplicationCommandType CommandType { get { return ApplicationCommandType.RemoveWorkspace; } }

        /// <summary>
        /// The workspace id.
        /// </summary>
        public string WorkspaceId
        { 
            get => _workspaceId;
            set => _workspaceId = value; 
        }
    }
}
