/*
 * Element ids for the VWAP quick-settings panel, several prefixed with "VWAP:" to scope them
 * within the page.
 */
namespace VolumeAnalysisPlugin.PluginTypes.VwapPluginType
{
	public static class ID
	{
		public static string SETTINGS = "settingsVWAP";
        public static string WINDOW = "VWAP";
        public static string VISIBLE = "VWAP:visible";
        public static string BASE_PERIOD = "VWAP:basePeriod";
        public static string PERIOD_VALUE = "VWAP:PeriodValue";
        public static string SHOW_STD = "VWAP:ShowStd";
	}
}
