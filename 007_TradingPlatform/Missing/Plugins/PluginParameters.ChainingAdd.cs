// Chart leftovers: the drawing time-frame editor chains Add(key: …, value: …); under those argument names
// only the dictionary's own Add (void, throws on a repeated key) was found, so the chain could not compile. This is the
// class's chaining Add (overwrites a key, returns the parameters) under the names the caller uses.
namespace TradingPlatform.PresentationLayer.Plugins;

public partial class PluginParameters
{
    public PluginParameters Add<T>(string key, T value) => this.Add(key, (object)value);
}
