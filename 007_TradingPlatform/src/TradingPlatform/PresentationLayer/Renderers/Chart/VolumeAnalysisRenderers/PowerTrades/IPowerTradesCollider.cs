/*
 * Shapes load their values through UpdateCollider and test points with CheckCollision.
 */
namespace TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;

public interface IPowerTradesCollider
{
    float CenterX { get; }
    float CenterY { get; }
    float InternalRadius { get; }

    void UpdateCollider(params float[] parameters);
    bool CheckCollision(Point position);

    public float DistanceTo(Point position)
    {
        var deltaX = position.X - CenterX;
        var deltaY = position.Y - CenterY;
        // Gives the squared distance from the center, with no root: the point (3,4) from (0,0)
        // gives 25.
        return deltaX * deltaX + deltaY * deltaY;
    }
}
