/*
 * Hit-tests a point against an axis-aligned rectangle with a one-unit margin on every side. The
 * center is stored apart from the rectangle, and the radius is half the rectangle's height.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;


namespace PowerTradesColliders;

internal struct RectangleCollider : IPowerTradesCollider
{
    public float CenterX { readonly get; private set; }
    public float CenterY { readonly get; private set; }
    public float InternalRadius { readonly get; private set; }
    private RectangleF m_rect;

    public void UpdateCollider(params float[] parameters)
    {
        // The expected order is center X, center Y, then rectangle X, Y, width and height, and
        // shorter arrays change nothing.
        if(parameters.Length < 6)
        {
            return;
        }

        CenterX = parameters[0];
        CenterY = parameters[1];

        m_rect.X = parameters[2];
        m_rect.Y = parameters[3];
        m_rect.Width = parameters[4];
        m_rect.Height = parameters[5];

        InternalRadius = m_rect.Height / 2f;
    }

    public bool CheckCollision(Point position)
    {
        // With rectangle X 10 and width 20, point X values from 9 to 31 pass this check.
        if(position.X < m_rect.Left - 1 || position.X > m_rect.Right + 1)
        {
            return false;
        }
        if(position.Y > m_rect.Bottom + 1 || position.Y < m_rect.Top - 1)
        {
            return false;
        }

        return true;
    }
}
