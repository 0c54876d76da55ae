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

    public static string 낰냮() => "{Resources.낰냮}";
}
