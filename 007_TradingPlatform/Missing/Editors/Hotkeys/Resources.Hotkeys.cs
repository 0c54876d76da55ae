namespace 넎;

/// <summary>
/// The hidden string holder the custom hotkey editors of src/_ read (template names, the settings window's name, event
/// arguments). Its data is absent, so each member is a marker made from its own name.
/// </summary>
internal static class Resources
{
    public const string 낀넌넃 = "{Resources.낀넌넃}";
    public const string 낰냣 = "{Resources.낰냣}";
    public const string 언넎넏넚넏넎 = "{Resources.언넎넏넚넏넎}";
    // the hotkey row's (src/_/HotkeyItemViewController): its chips' templates, its save button's text and event
    public const string 넌넞넘넏 = "{Resources.넌넞넘넏}";
    public const string 넡낱넵 = "{Resources.넡낱넵}";
    public const string 넏넠넘넞넏 = "{Resources.넏넠넘넞넏}";
    public const string ApplyNewHotkey = "{Resources.ApplyNewHotkey}";
    public const string 넍넛 = "{Resources.넍넛}";

    public static string 낰냮() => "{Resources.낰냮}";
}
