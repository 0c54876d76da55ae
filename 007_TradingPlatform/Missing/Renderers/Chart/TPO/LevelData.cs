using System.Drawing;

namespace TradingPlatform.PresentationLayer.Renderers.Chart.TPO;

/// <summary>
/// A TPO profile's level line waiting to be drawn (TPOChartRenderer): its price, where it starts on screen
/// (time x, price y), the pen, the level kind, and whether it runs on as a ray.
/// </summary>
public class LevelData
{
    public double LevelPrice { get; }
    public int LevelToTimeScreenCoordinate { get; }
    public int LevelToPriceScreenCoordinate { get; }
    public Pen Pen { get; }
    public ProfileLevelType LevelType { get; }
    public bool RayEnabled { get; }

    public LevelData(double levelPrice, int levelToTimeScreenCoordinate, int levelToPriceScreenCoordinate, Pen pen, ProfileLevelType levelType, bool rayEnabled)
    {
        LevelPrice = levelPrice;
        LevelToTimeScreenCoordinate = levelToTimeScreenCoordinate;
        LevelToPriceScreenCoordinate = levelToPriceScreenCoordinate;
        Pen = pen;
        LevelType = levelType;
        RayEnabled = rayEnabled;
    }
}
