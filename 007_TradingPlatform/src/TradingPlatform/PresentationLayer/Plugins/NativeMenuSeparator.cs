namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents a delimiter used to visually separate items in a menu, such as a context menu or toolbar button list.
/// </summary>
/// <remarks>Use NativeMenuSeparator to improve readability by grouping related menu items together. This class
/// is typically used in conjunction with other menu item types to structure native application menus. NativeMenuSeparator
/// does not respond to user interaction and is only intended for display purposes.</remarks>
public class NativeMenuSeparator : NativeMenuItem
{
}
