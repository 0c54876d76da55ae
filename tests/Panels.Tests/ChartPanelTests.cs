using ChartPanel;
using TradingPlatform.BusinessLayer.Chart;

namespace Panels.Tests;

// 046's ChartPanel folder: its favourite drawings manager.
public class ChartPanelTests
{
    // A drawing tool added to the favourites is kept in the saved settings (the chart panel's general settings group
    // "FavoriteDrawings") and comes back when they are loaded; a tool removed before loading does not stay.
    [Fact]
    public void A_favourite_drawing_tool_is_saved_and_comes_back_on_load()
    {
        var before = FavoriteDrawingsManager.Settings;
        try
        {
            FavoriteDrawingsManager.AddFavoriteTool(DrawingType.AndrewsPitchfork);
            var saved = FavoriteDrawingsManager.Settings;

            FavoriteDrawingsManager.RemoveFavoriteTool(DrawingType.AndrewsPitchfork);
            Assert.DoesNotContain(DrawingType.AndrewsPitchfork, FavoriteDrawingsManager.FavoriteTools);

            FavoriteDrawingsManager.Settings = saved;
            Assert.Contains(DrawingType.AndrewsPitchfork, FavoriteDrawingsManager.FavoriteTools);
        }
        finally
        {
            FavoriteDrawingsManager.Settings = before;
        }
    }
}
