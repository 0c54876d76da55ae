/*
 * Hit-tests a point against a triangle given by three vertices, using the sign of a cross product
 * along each edge. The side length and center come in with the vertices, and the radius is half
 * the side.
 */
using TradingPlatform.PresentationLayer.Renderers.Chart.VolumeAnalysisRenderers.PowerTrades;


namespace PowerTradesColliders;

internal struct TriangleCollider : IPowerTradesCollider
{
    public float CenterX { readonly get; private set; }
    public float CenterY { readonly get; private set; }
    public float InternalRadius { readonly get; private set; }
    private float m_side;

    private PointF[] m_vertices;

    public TriangleCollider()
    {
        CenterX = 0;
        CenterY = 0;
        InternalRadius = 0;
        m_side = 0;
        // The vertex array is allocated once here, and UpdateCollider fills it in place.
        m_vertices = new PointF[3];
    }

    public void UpdateCollider(params float[] parameters)
    {
        // The expected order is side, center X, center Y, then X and Y of each vertex; fewer than
        // nine values change nothing.
        if(parameters.Length < 9)
        {
            return;
        }

        m_side = parameters[0];

        CenterX = parameters[1];
        CenterY = parameters[2];
        m_vertices[0].X = parameters[3];
        m_vertices[0].Y = parameters[4];
        m_vertices[1].X = parameters[5];
        m_vertices[1].Y = parameters[6];
        m_vertices[2].X = parameters[7];
        m_vertices[2].Y = parameters[8];

        InternalRadius = m_side / 2f;
    }

    public bool CheckCollision(Point position)
    {
        if (m_vertices.Length < 3)
        {
            return false;
        }
        var d1 = Sign(m_vertices[0], m_vertices[1], position.X, position.Y);
        var d2 = Sign(m_vertices[1], m_vertices[2], position.X, position.Y);
        var d3 = Sign(m_vertices[2], m_vertices[0], position.X, position.Y);

        // The point is inside or on an edge when all three signs agree, so either winding order
        // works, and a zero matches both sides.
        return d1 >= 0 && d2 >= 0 && d3 >= 0 || d1 <= 0 && d2 <= 0 && d3 <= 0;
    }

    private float Sign(PointF a, PointF b, int pX, int pY)
    {
        // Gives the cross product of edge a to b with a to the point: its sign shows the side of
        // the line, and zero means the point is on the line.
        return (b.X - a.X) * (pY - a.Y) - (b.Y - a.Y) * (pX - a.X);
    }
}
