// Stand-in for the hidden key table Entries (workspace file entries): its texts are absent from the repository, so
// each entry's value is a marker made from its own name (nothing is decoded). Writer and reader use the same marker.
namespace TradingPlatform.PresentationLayer
{
    internal enum Entries
    {
        CUSTOM_SETTINGS,
        ERROR_DURING_CHANGE_WORKSPACE_META_INFO,
        ERROR_DURING_PLUGINS_LOADING,
        ERROR_DURING_PLUGIN_SETTINGS_LOADING,
        ERROR_DURING_SAVING_PLUGINS_CONTAINER_TO_FILE,
        HEIGHT,
        LEFT,
        RESTORE_HEIGHT,
        RESTORE_LEFT,
        RESTORE_TOP,
        RESTORE_WIDTH,
        SERIALIZED_ITEM_ID,
        TOP,
        WIDTH,
        WINDOW_STATE,
        WORKSPACE_ITEMS,
    }

    internal static class EntriesExtensions
    {
        public static string GetValue(this Entries entry) => "{Entries." + entry + "}";
    }
}
