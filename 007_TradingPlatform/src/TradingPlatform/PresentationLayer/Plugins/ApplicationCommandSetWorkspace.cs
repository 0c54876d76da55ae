/*
 * Carries a workspace identifier for a set-workspace request, identified by the fixed SetWorkspace
 * command type.
 */
using System.Runtime.CompilerServices;

namespace TradingPlatform.PresentationLayer.Plugins;

public class ApplicationCommandSetWorkspace : ApplicationCommand
{
    [CompilerGenerated]
    private string workspaceId;

    public override ApplicationCommandType CommandType
    {
        get
        {
            return ApplicationCommandType.SetWorkspace;
        }
    }

    /// <summary>
    /// The identifier is stored as given; a null or empty string passes through with no check.
    /// </summary>
    public string WorkspaceId
    {
        [CompilerGenerated]
        get
        {
            return workspaceId;
        }
        [CompilerGenerated]
        set
        {
            workspaceId = value;
        }
    }
}
