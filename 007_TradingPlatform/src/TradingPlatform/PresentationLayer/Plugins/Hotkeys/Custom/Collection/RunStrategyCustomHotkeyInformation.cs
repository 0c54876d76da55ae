using System.Linq;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins.CustomActions;

namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom.Collection;

/// <summary>
/// Class represents run strategy Hotkeys information.
/// </summary>
public sealed class RunStrategyCustomHotkeyInformation : ScriptInfoCustomHotkeyInformation<StrategyInfo>
{
    public RunStrategyCustomHotkeyInformation(NativeKey key, NativeModifierKeys modifiers, string name, string id)
        : base(key, modifiers, CustomHotkeysType.RunStrategy, name, id)
    { }

    /// <inheritdoc  cref="ScriptInfoCustomHotkeyInformation{TScriptInfo}.GetScriptInfoByStringId"/>
    protected override StrategyInfo GetScriptInfoByStringId(string scriptKey)
    {
        // The match is on the whole of the key's string form, and the first hit in All order
        // wins. Returns null when nothing matches, in which case FromXElement leaves ScriptInfo
        // unchanged.
        var strategyInformation = Core.Instance.Strategies.All.FirstOrDefault(a => a.Key.ToString() == scriptKey);
        return strategyInformation;
    }
}
