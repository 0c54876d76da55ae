namespace TradingPlatform.BusinessLayer.Utils;

/// <summary>The program's fixed places and names.</summary>
public static partial class Const
{
    /// <summary>The folder the program runs from (where its parts are).</summary>
    public static string EXECUTING_FOLDER => AppContext.BaseDirectory;

    /// <summary>The program's folder for temporary files (under the system's temp folder).</summary>
    public static string TEMP_PATH => Path.Combine(Path.GetTempPath(), "TradingPlatform");

    /// <summary>The folder of the user's own plug-ins, scanned after the built-in ones (named by PLUGINS_FOLDER).</summary>
    public static string CUSTOM_PLUGINS_PATH => Path.Combine(EXECUTING_FOLDER, PLUGINS_FOLDER);

    /// <summary>The program's cache of downloaded history (emptied by the host's Clear cache).</summary>
    public static string HISTORY_PATH => Path.Combine(TEMP_PATH, "History");

    /// <summary>The program's cache of volume analysis data (emptied by the host's Clear cache).</summary>
    public static string VOLUME_ANALYSIS_PATH => Path.Combine(TEMP_PATH, "VolumeAnalysis");

    // Names of the program's own folders and setting keys; their texts are not in the repository, so each is a marker
    // made from its name.
    public const string SETTINGS_FOR_SYMBOL = "{Const.SETTINGS_FOR_SYMBOL}";
    public const string HOTKEYS = "{Const.HOTKEYS}";
    public const string GENERAL_SETTINGS = "{Const.GENERAL_SETTINGS}";
    public const string IS_FAVORITE = "{Const.IS_FAVORITE}";
    public const string TEMPLATE_FOLDER = "{Const.TEMPLATE_FOLDER}";
    public const string PLUGINS_FOLDER = "{Const.PLUGINS_FOLDER}";
    public const string HUB = "{Const.HUB}";
    public const string DEFAULT_TEMPLATE_NAME = "{Const.DEFAULT_TEMPLATE_NAME}";
    public const string DEFAULT_ICON_16x16 = "{Const.DEFAULT_ICON_16x16}";
    public const string CUSTOM_HOTKEYS = "{Const.CUSTOM_HOTKEYS}";
    public const string TITLE = "{Const.TITLE}";
    public const string TEXT = "{Const.TEXT}";
    public const string IMAGE_PATH = "{Const.IMAGE_PATH}";
    public const string WINDOW_POSITION_TYPE = "{Const.WINDOW_POSITION_TYPE}";
    public const string CONFIRM_CALLBACK = "{Const.CONFIRM_CALLBACK}";
    public const string CURRENT_WORKSPACE_SIZE = "{Const.CURRENT_WORKSPACE_SIZE}";
    public const string DEFAULT_PARAMETER = "{Const.DEFAULT_PARAMETER}";
    public const string INITIAL_PARAMETER = "{Const.INITIAL_PARAMETER}";
    public const string LOCATION = "{Const.LOCATION}";
    public const string MANUALLY_CREATED = "{Const.MANUALLY_CREATED}";
}
