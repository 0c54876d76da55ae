/*
 * Declares a plugin type that adds no members of its own and relies wholly on its Plugin base.
 */
using TradingPlatform.PresentationLayer.Plugins;

namespace LadderViewPanel;

public class ScalperPanelPlugin : Plugin
{
}
