namespace TradingPlatform.BusinessLayer
{
    public sealed partial class IndicatorsManager
    {
        // The chart listens to it to recheck its indicators. The indicator registry is filled once, at start, from the
        // built-in indicators and the program's folder; nothing recompiles or replaces an indicator's script later, so
        // nothing raises it here.
        public event Action<ScriptInfo, ScriptInfoEventArgs> ScriptUpdated;
    }
}
