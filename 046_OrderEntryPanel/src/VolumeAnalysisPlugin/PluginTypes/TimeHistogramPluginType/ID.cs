/*
 * Element ids the time histogram panel binds to: settings button, window, visibility checkbox and
 * data source dropdown.
 */
namespace VolumeAnalysisPlugin.PluginTypes.TimeHistogramPluginType
{
    public static class ID
    {
        public static string SETTINGS = "settingstimeHistogram";
        public static string WINDOW = "timeHistogram";
        public static string VISIBLE = "timeHistogram:visible";
        public static string DATASOURCE = "datasource";
    }
}
