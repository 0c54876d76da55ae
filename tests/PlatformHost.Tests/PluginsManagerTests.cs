using System.IO;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer;

namespace PlatformHost.Tests;

public class PluginsManagerTests
{
    // PluginsManager looks the panels up under names from the hidden string table a.bt (the built-in folders, their file
    // pattern and the static info method); that table's texts are absent, so each is a marker and no panel type
    // answers to it. The scan still runs over the program's folder and the user's plug-ins folder, which it creates.
    [Fact]
    public void LoadPlugins_creates_the_user_folder_and_registers_no_panel_while_the_info_method_name_is_hidden()
    {
        var manager = new PluginsManager();

        manager.LoadPlugins();

        Assert.True(Directory.Exists(Const.CUSTOM_PLUGINS_PATH));
        Assert.Empty(manager.Plugins);
    }
}
