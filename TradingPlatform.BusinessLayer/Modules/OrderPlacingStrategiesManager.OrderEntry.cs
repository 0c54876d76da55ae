namespace TradingPlatform.BusinessLayer.Modules;

public sealed partial class OrderPlacingStrategiesManager
{
    // The order entry's strategy list listens to these (046). The registry is filled once, at start, from the parts of
    // the program's folder; nothing adds, changes or removes a strategy type later, so nothing raises them here.
    public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptAdded;
    public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptUpdated;
    public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptDeleted;
}
