/*
 * Element ids for the time statistics panel: settings and priority buttons, window, visibility
 * checkbox, and each row's checkbox suffix.
 */
namespace VolumeAnalysisPlugin.PluginTypes.TimeStatisticsPluginType
{
    public static class ID
    {
        public static string SETTINGS = "settingstimeStatistics";
        public static string WINDOW = "timeStatistics";
        public static string VISIBLE = "timeStatistics:visible";
        public static string CHECKBOX = "checkBox";
        public static string PRIORITY = "priorityStatistics";
    }
}
