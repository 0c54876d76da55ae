namespace TradingPlatform.BusinessLayer;

public sealed partial class StrategiesManager
{
    // 046's backtest panel listens to it to restart on a rebuilt strategy. The registry is filled once, at start, from
    // the program's folder; nothing recompiles or replaces a strategy's script later, so nothing raises it here.
    public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptUpdated;
}
