/*
 * Holds string keys for the cluster plugin type's window and settings, and for options such as
 * visibility, data source mode, background, visualization and two data sources.
 */
namespace VolumeAnalysisPlugin.PluginTypes.ClusterPluginType
{
    public static class ID
    {
        public static string SETTINGS = "settingsClusterWindow";
        public static string WINDOW = "ClusterWindow";
        public static string VISIBLE = "visible";
        public static string DATASOURCE_MODE = "type";
        public static string BACKGROUND = "background";

        public static string VISUALIZATION = "visualization";

        public static string DATASOURCE1 = "datasource1";

        public static string DATASOURCE2 = "datasource2";
    }
}
