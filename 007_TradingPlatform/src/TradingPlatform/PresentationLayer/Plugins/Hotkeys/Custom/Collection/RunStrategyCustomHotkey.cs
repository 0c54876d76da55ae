/*
 * Starts a strategy when its hotkey fires. The script info and settings chosen on the hotkey's
 * information create and configure a new strategy, which runs on a separate task and is announced
 * in a deal ticket.
 */
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Declaration of the Run strategy action.
/// </summary>
public sealed class RunStrategyCustomHotkey : CustomHotkey
{
    #region Private fields

    private readonly RunStrategyCustomHotkeyInformation _hotkeyInformation;

    #endregion Private fields

    #region ClassLifeCycle

    public RunStrategyCustomHotkey(RunStrategyCustomHotkeyInformation hotkeyInfo)
        : base(hotkeyInfo)
    {
        this._hotkeyInformation = hotkeyInfo;
    }

    #endregion ClassLifeCycle

    #region Public methods

    protected override void InvokeCustomAction(object sender)
    {
        if (this._hotkeyInformation?.ScriptInfo == null)
            return;

        // The task is not awaited, so the hotkey returns at once and a failure inside the task
        // isn't seen here.
        Task.Factory.StartNew(RunStrategyAction);
    }

    #endregion Public methods

    #region Private methods

    private void RunStrategyAction()
    {
        var strategy = Core.Instance.Strategies.CreateStrategy(this._hotkeyInformation.ScriptInfo);
        strategy.Settings = this._hotkeyInformation.Settings;
        strategy.Run();

        // The message uses the instance name, or the strategy name when that is null.
        Core.Instance.PushDealTicket(Strings.Strategies, Strings.TheStrategy + (strategy.InstanceName ?? strategy.Name) + Strings.wasStarted);
    }

    #endregion Private methods
}
