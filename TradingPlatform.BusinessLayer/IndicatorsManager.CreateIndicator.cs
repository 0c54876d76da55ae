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

namespace TradingPlatform.BusinessLayer
{
    public sealed partial class IndicatorsManager
    {
        /// <summary>An indicator of the registered type the key names (a saved chart's indicator); null when none is.</summary>
        public Indicator CreateIndicator(ScriptKey key)
        {
            var info = key == null ? null : this.All.FirstOrDefault(i => i.Key != null && i.Key.Equals(key))
                ?? (string.IsNullOrEmpty(key.AssemblyName) ? this.All.FirstOrDefault(i => i.Key?.TypeName == key.TypeName) : null);
            return info == null ? null : this.CreateIndicator(info);
        }

        /// <summary>An indicator of the registered type with the name (a saved chart's indicator without a key); null
        /// when none is. The registry is fixed at start, so the creation type asks for nothing more.</summary>
        public Indicator CreateIndicator(string name, string shortName, string group, ScriptCreationType creationType)
        {
            var info = this.All.FirstOrDefault(i => i.Name == name);
            return info == null ? null : this.CreateIndicator(info);
        }
    }
}
