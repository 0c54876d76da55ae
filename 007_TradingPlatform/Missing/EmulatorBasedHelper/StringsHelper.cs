// Chart centre: the hidden string holder the chart plates read their "no data" text from
// (EmulatorBasedHelper.StringsHelper); its text is absent, so it returns a marker made from its own name.
namespace EmulatorBasedHelper
{
    internal static class StringsHelper
    {
        public static string PanelEmptyData() => "{StringsHelper.PanelEmptyData}";
    }
}
