namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents the thickness of a frame around a rectangle.
/// </summary>
public struct NativePadding
{
    private int _left;
    private int _top;
    private int _right;
    private int _bottom;

    /// <summary>
    /// Gets or sets the distance, in pixels, from the left edge of the bounding rectangle to the content area.
    /// </summary>
    public int Left
    {
        readonly get => _left;
        set => _left = value;
    }

    /// <summary>
    /// Gets or sets the distance, in pixels, from the top edge of the component to its content area.
    /// </summary>
    public int Top
    {
        readonly get => _top;
        set => _top = value;
    }

    /// <summary>
    /// Gets or sets the distance, in pixels, between the right edge of the control and its content area.
    /// </summary>
    public int Right
    {
        readonly get => _right;
        set => _right = value;
    }

    /// <summary>
    /// Gets or sets the distance, in pixels, from the bottom edge of the control to the content area.
    /// </summary>
    public int Bottom
    {
        readonly get => _bottom;
        set => _bottom = value;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativePadding"/> class by using the specified padding for all four sides.
    /// </summary>
    /// <param name="padding"> Specifies a value for all four sides. </param>
    public NativePadding(int padding)
    {
        // A struct constructor must assign every field; each setter writes one, so all four are
        // set.
        this.Right = this.Bottom = padding;
        this.Top = this.Left = padding;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativePadding"/> class by using the specified padding for 
    /// the left, top, right and bottom.
    /// </summary>
    /// <param name="left"> Specifies a value for the <see cref="NativePadding.Left "/> property. </param>
    /// <param name="top"> Specifies a value for the <see cref="NativePadding.Top"/> property. </param>
    /// <param name="right"> Specifies a value for the <see cref="NativePadding.Right"/> property. </param>
    /// <param name="bottom"> Specifies a value for the <see cref="NativePadding.Bottom"/> property. </param>
    public NativePadding(int left, int top, int right, int bottom)
    {
        this.Left = left;
        this.Top = top;
        this.Right = right;
        this.Bottom = bottom;
    }

    /// <summary>Specifies the width of the nonclient area for all four sides is 0.</summary>
    /// <returns>The width of the nonclient area.</returns>
    public static readonly NativePadding Fill = new NativePadding(0, 0, 0, 0);
}
