/*
 * Hit-tests a point against a circle whose center and radius are set through UpdateCollider, and
 * points on the edge count as inside.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;


namespace PowerTradesColliders;

internal struct CircleCollider : IPowerTradesCollider
{
    public float CenterX { readonly get; private set; }
    public float CenterY { readonly get; private set; }
    public float InternalRadius { get; private set; }

    public void UpdateCollider(params float[] parameters)
    {
        // With fewer than three values, the previous center and radius stay as they were, and any
        // extra values are ignored.
        if(parameters.Length < 3)
        {
            return;
        }

        CenterX = parameters[0];
        CenterY = parameters[1];
        InternalRadius = parameters[2];
    }

    public bool CheckCollision(Point position)
    {
        // Compares squared lengths: with center (0,0) and radius 5, the point (3,4) gives 25 <=
        // 25, so it is a hit.
        return Math.Pow(position.X - CenterX, 2) + Math.Pow(position.Y - CenterY, 2) <= InternalRadius * InternalRadius;
    }
}
