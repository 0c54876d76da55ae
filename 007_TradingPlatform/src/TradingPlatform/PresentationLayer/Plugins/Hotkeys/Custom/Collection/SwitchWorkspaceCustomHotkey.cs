/*
 * Switches the application to the workspace chosen on the hotkey by sending a set-workspace
 * command with that workspace's id.
 */
namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Declaration of the Switch workspace action.
/// </summary>
public sealed class SwitchWorkspaceCustomHotkey : CustomHotkey
{
    #region Private fields

    private readonly SwitchWorkspaceCustomHotkeyInformation _hotkeyInformation;

    #endregion Private fields

    #region ClassLifeCycle

    /// <inheritdoc cref="IndicatorCustomHotkeyInformation"/>
    public SwitchWorkspaceCustomHotkey(SwitchWorkspaceCustomHotkeyInformation hotkeyInfo)
        : base(hotkeyInfo)
    {
        this._hotkeyInformation = hotkeyInfo;
    }

    #endregion ClassLifeCycle

    #region Public methods

    protected override void InvokeCustomAction(object sender)
    {
        // SelectedWorkspace looks the workspace up by name on each access, so a renamed or removed
        // workspace turns the hotkey into a no-op. The id below comes from a second lookup.
        if (this._hotkeyInformation.SelectedWorkspace == null)
            return;

        Application.Instance.SendCommand(new TradingPlatform.PresentationLayer.Plugins.ApplicationCommandSetWorkspace()
        {
            WorkspaceId = this._hotkeyInformation.SelectedWorkspace.Id
        });
    }

    #endregion Public methods
}
