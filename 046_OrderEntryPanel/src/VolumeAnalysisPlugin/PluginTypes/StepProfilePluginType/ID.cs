/*
 * Holds the HTML element ids and id suffixes the step profile panel uses to find its window,
 * settings button and per-row controls.
 */
namespace VolumeAnalysisPlugin.PluginTypes.StepProfilePluginType
{
    public static class ID
    {
        public static string SETTINGS = "settingsstepProfile";
        public static string WINDOW = "stepProfile";
        public static string VISIBLE = "stepProfile:visible";

        public static string DATASOURCE = "datasourceStep";
        public static string STEPBASE = "stepBase";
        public static string STEPKOEF = "stepKoef";
        public static string SHOW_POC = "stepProfile:highlight";
        public static string SHOW_VA = "stepProfile:showVA";
    }
}
