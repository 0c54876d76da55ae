using TradingPlatform.BusinessLayer.Serialization;

namespace TradingPlatform.BusinessLayer;

// The strategies manager panel (046's StrategyManagerPanel): its "restore state after shutdown" option, and
// the script-updated event its rows listen to.
public sealed partial class StrategiesManager
{
    /// <summary>The setting a saved strategy carries for "it was running when saved"; taken off again when loaded.</summary>
    private const string WAS_RUNNING_SETTING = "StrategiesManager.WasRunning";

    /// <summary>
    /// When set, the strategies that were running when the program saved them (<see cref="SaveStrategies"/>) are run
    /// again once their saved settings are put back (<see cref="OnSettingsLoaded"/>).
    /// </summary>
    public bool RestoreStateAfterShutdown { get; set; }

    /// <summary>
    /// Raised when the registry lists a strategy class under a key anew with another type (a newer build of its part).
    /// The registry is listed from the program's folder at start, so this happens only when it is listed again.
    /// </summary>
    public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptUpdated;

    /// <summary>Raises <see cref="ScriptUpdated"/> for each key listed before whose type is now another one.</summary>
    private void RaiseScriptUpdates(StrategyInfo[] previous)
    {
        foreach (var info in this.All)
        {
            var old = previous.FirstOrDefault(p => p.Key == info.Key);
            if (old != null && old.Type != info.Type)
                this.ScriptUpdated?.Invoke(info, new ScriptInfoEventArgs());
        }
    }

    /// <summary>The saved groups (in the order of <see cref="Created"/>) carry each strategy's running state.</summary>
    private void AddRunStates(List<IXElementSerialization> groups)
    {
        var strategies = this.Created.Where(s => s != null).ToArray();
        for (int i = 0; i < groups.Count && i < strategies.Length; i++)
        {
            if (groups[i] is not SettingItemGroup group || group.Value is not IList<SettingItem> settings)
                continue;

            // a copy: the strategy's own list stays as it is
            var saved = new List<SettingItem>(settings)
            {
                new SettingItemBoolean(WAS_RUNNING_SETTING, strategies[i].State == StrategyState.Running),
            };
            groups[i] = new SettingItemGroup(group.Name, saved);
        }
    }

    /// <summary>
    /// Takes the running-state setting off the strategies that got their saved settings, and runs those that were
    /// running when <see cref="RestoreStateAfterShutdown"/> is set.
    /// </summary>
    private void RestoreRunStates(IEnumerable<(Strategy Strategy, IList<SettingItem> Settings)> loaded)
    {
        foreach (var (strategy, _) in loaded)
        {
            var mark = strategy.Settings.GetItemByName(WAS_RUNNING_SETTING);
            if (mark == null)
                continue;

            strategy.Settings.Remove(mark);
            if (this.RestoreStateAfterShutdown && mark.Value is true)
                Task.Run(strategy.Run);
        }
    }
}
