/*
 * Builds the option lists for the heat map settings: view mode, value source and data mode. Each
 * entry pairs a localized title with the enum value cast to int, so the int stored in a chosen
 * item converts straight back to the enum member. View and source titles come from each member's
 * enum description, while data mode titles are literal strings passed to the localizer.
 */
using System.Collections.Generic;
using TradingPlatform.PresentationLayer.Plugins.ViewControllers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Plugins;
using TradingPlatform.PresentationLayer;

namespace MarketHeatMapPanel
{
    static class MarketHeatMapUtils
    {       
        internal static List<ComboItem> GetLocalizedHeatmapViewModes()
        {
            return new List<ComboItem>
            {
                new ComboItem( loc._( EnumExtensions.GetDescription(MarketHeatMapView.Cells) ), ( int) MarketHeatMapView.Cells ),
                new ComboItem( loc._( EnumExtensions.GetDescription(MarketHeatMapView.Treemap) ), ( int) MarketHeatMapView.Treemap )
            };
        }

        internal static List<ComboItem> GetLocalizedHeatmapSourceTypes()
        {
            return new List<ComboItem>
            {
                new ComboItem( loc._( EnumExtensions.GetDescription(MarketHeatMapSource.Change) ),( int)MarketHeatMapSource.Change),
                new ComboItem( loc._( EnumExtensions.GetDescription(MarketHeatMapSource.Volume) ),( int)MarketHeatMapSource.Volume)
            };
        }

        internal static List<ComboItem> GetLocalizedHeatmapDataModes()
        {
            // These titles are not taken from enum descriptions, so a new MarketHeatMapDataType
            // member needs its own entry and title here.
            return new List<ComboItem>
            {
                new ComboItem( loc._("Real time"), (int)MarketHeatMapDataType.Realtime),
                new ComboItem( loc._("History"), (int)MarketHeatMapDataType.Historical)
            };
        }       
    }
}
