/*
 * Holds the element ids of the chart export screen: the export and close buttons, the check-all
 * checkbox, and the separator and time zone dropdowns.
 */
using ChartPanel.Export;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using System.Extensions;
using ChartPanel.AdditionalScreens.FuturesRolloverScreen;
using TradingPlatform.PresentationLayer.Exporting;

namespace ExportScreenPlugin
{
    static class Id
    {
        public const string EXPORT_BUTTON = "export";
        public const string CLOSE_BUTTON = "close";
        public const string CHECK_ALL_CHECKBOX = "checkAll";
        public const string SEPARATOR_DROPDOWN = "separator";
        public const string TIMEZONE_DROPDOWN = "timezone";
    }
}
