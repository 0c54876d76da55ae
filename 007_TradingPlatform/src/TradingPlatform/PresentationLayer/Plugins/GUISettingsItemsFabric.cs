using System.Xml.Linq;
using TradingPlatform.BusinessLayer.Serialization;
using TradingPlatform.PresentationLayer.Plugins.Hotkeys;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides factory methods for deserializing GUI setting items from XML elements.
/// </summary>
public static class GUISettingsItemsFabric
{
    /// <summary>
    /// Creates an appropriate <see cref="IXElementSerialization"/> instance from the specified XML node.
    /// </summary>
    /// <param name="node">The XML element node to deserialize from.</param>
    /// <returns>An <see cref="IXElementSerialization"/> instance for the specified node.</returns>
    public static IXElementSerialization DesserrializationFabric(XElement node)
    {
        IXElementSerialization item;

        // Hotkey lists are recognised here by their type name before the general factory sees the
        // node; a null node or missing type element falls through to the general factory.
        if (node?.Element(Constants.SettingItemType)?.Value == "SettingItemHotkeyList")
            item = new SettingItemHotkeyList();
        else
            item = SettingItem.DesserrializationFabric(node);

        return item;
    }
}
