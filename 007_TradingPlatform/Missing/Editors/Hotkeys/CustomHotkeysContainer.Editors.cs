namespace TradingPlatform.PresentationLayer.Plugins.Hotkeys.Custom;

/// <summary>The container's side of the custom hotkeys editor (written from CustomHotkeysViewController).</summary>
public partial class CustomHotkeysContainer
{
    /// <summary>
    /// An editor hands back the hotkey information it changed: the container's hotkey of that id holds the information
    /// (the editor edits the container's own object), so it runs with the new data; an information of another object
    /// under a known id replaces the old one's data in place. Returns the kept information, or null for an unknown id.
    /// </summary>
    internal CustomHotkeyInformation AddCustomHotkey(CustomHotkeyInformation hotkeyInfo)
    {
        if (hotkeyInfo is null)
            return null;

        var hotkey = this.CustomHotkeys.Find(x => x.CustomHotkeyInfo.Id == hotkeyInfo.Id);
        if (hotkey is null)
            return null;

        if (!ReferenceEquals(hotkey.CustomHotkeyInfo, hotkeyInfo))
            hotkey.CustomHotkeyInfo.FromXElement(hotkeyInfo.ToXElement(), new BusinessLayer.Serialization.DeserializationInfo(BusinessLayer.SettingItem.DesserrializationFabric));

        return hotkey.CustomHotkeyInfo;
    }
}
