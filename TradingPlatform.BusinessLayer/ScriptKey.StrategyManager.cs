namespace TradingPlatform.BusinessLayer;

// 046's strategies manager panel: strategy templates are kept under the strategy's name, and their saved
// key is read from a string setting.
public sealed partial class ScriptKey
{
    /// <summary>The name the strategies registry lists this key under; the class's own name where it lists none.</summary>
    public string ScriptName
    {
        get
        {
            var info = Core.Instance.Strategies.All.FirstOrDefault(i => i.Key == this);
            if (info != null)
                return info.Name;

            int dot = this.TypeName.LastIndexOf('.');
            return dot < 0 ? this.TypeName : this.TypeName[(dot + 1)..];
        }
    }

    /// <summary>The key of a string setting holding its text form.</summary>
    public static ScriptKey CreateScriptKeyFromString(SettingItemString item) => CreateScriptKeyFromString(item?.Value as string);
}
