using LorneRixClient;

namespace LorneRix;

/// <summary>
/// The broker's demo or live endpoints (absent from the repository). The addresses are not in the code: the static
/// settings hold them (empty by default), and the part's ConnectionSettings carries them with the application licence.
/// </summary>
internal class ValvatixEnvironment
{
    public static string DemoRestUrl { get; set; } = string.Empty;
    public static string DemoWebSocketUrl { get; set; } = string.Empty;
    public static string LiveRestUrl { get; set; } = string.Empty;
    public static string LiveWebSocketUrl { get; set; } = string.Empty;
    public static string AppLicense { get; set; } = string.Empty;

    public ConnectionSettings Settings { get; }
    public bool IsDemo { get; }

    private ValvatixEnvironment(ConnectionSettings settings, bool isDemo)
    {
        Settings = settings;
        IsDemo = isDemo;
    }

    public static ValvatixEnvironment Demo() => new(new ConnectionSettings(AppLicense, DemoRestUrl, DemoWebSocketUrl), true);

    public static ValvatixEnvironment Live() => new(new ConnectionSettings(AppLicense, LiveRestUrl, LiveWebSocketUrl), false);
}
