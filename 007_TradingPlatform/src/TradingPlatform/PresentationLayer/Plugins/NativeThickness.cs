namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Defines sizes for four sides of a rectangle.
/// </summary>
public class NativeThickness
{
    private double _left;
    private double _top;
    private double _right;
    private double _bottom;

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeThickness"/> class.
    /// </summary>
    public NativeThickness()
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeThickness"/> class using the specified NativeThickness as the source.
    /// </summary>
    /// <param name="original">Source NativeThickness.</param>
    public NativeThickness(NativeThickness original)
    {
        // Values are copied, so later changes to either instance do not affect the other.
        this.Left = original.Left;
        this.Top = original.Top;
        this.Right = original.Right;
        this.Bottom = original.Bottom;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeThickness"/> class by comparing the specified outer and client rectangles to determine the border widths.
    /// </summary>
    /// <param name="rect">The outer rectangle.</param>
    /// <param name="clientRect">The inner rectangle, whose left, top, right, and bottom edges define the client area.</param>
    /// <remarks>This constructor computes the border widths based on the difference between the outer and client rectangles.</remarks>
    public NativeThickness(Rectangle rect, Rectangle clientRect)
    {
        // Each side is the gap between the two rectangles; outer (0, 0, 100, 80) and client (5,
        // 20, 90, 50) give left 5, top 20, right 5, bottom 10.
        this.Left = clientRect.Left - rect.Left;
        this.Top = clientRect.Top - rect.Top;
        this.Right = rect.Right - clientRect.Right;
        this.Bottom = rect.Bottom - clientRect.Bottom;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeThickness"/> class by using a specified
    /// value for all four sides.
    /// </summary>
    /// <param name="value"> A value for all four sides. </param>
    public NativeThickness(double value)
    {
        double temp;
        this.Right = this.Bottom = value;
        this.Top = temp = value;
        this.Left = temp;
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeThickness"/> class by using a left, top,
    /// right and bottom values.
    /// </summary>
    /// <param name="left"> Left side. </param>
    /// <param name="top"> Top side. </param>
    /// <param name="right"> Right side. </param>
    /// <param name="bottom"> Bottom side. </param>
    public NativeThickness(double left, double top, double right, double bottom)
    {
        this.Left = left;
        this.Top = top;
        this.Right = right;
        this.Bottom = bottom;
    }

    /// <summary>
    /// Adds the specified offsets to the left, top, right, and bottom edges.
    /// </summary>
    /// <param name="left">The amount to add to the left edge.</param>
    /// <param name="top">The amount to add to the top edge.</param>
    /// <param name="right">The amount to add to the right edge.</param>
    /// <param name="bottom">The amount to add to the bottom edge.</param>
    /// <returns>The current instance, with updated edge values.</returns>
    public NativeThickness Add(double left, double top, double right, double bottom)
    {
        // Mutates this instance and returns it so calls can be chained; nothing new is allocated.
        this.Left += left;
        this.Top += top;
        this.Right += right;
        this.Bottom += bottom;
        return this;
    }

    /// <summary>
    /// Increases the value of the Top property by the specified amount.
    /// </summary>
    /// <param name="top">The amount to add to the current value of the Top property. Can be positive or negative.</param>
    /// <returns>The current instance with the Top property updated to reflect the new value.</returns>
    public NativeThickness AddTop(double top)
    {
        // Only Top changes; a negative amount shrinks it.
        this.Top += top;
        return this;
    }

    /// <summary>
    /// Left-side property.
    /// </summary>
    public double Left
    {
        get => _left;
        set => _left = value;
    }

    /// <summary>
    /// Top side property.
    /// </summary>
    public double Top
    {
        get => _top;
        set => _top = value;
    }

    /// <summary>
    /// Right side property.
    /// </summary>
    public double Right
    {
        get => _right;
        set => _right = value;
    }

    /// <summary>
    /// Bottom side property.
    /// </summary>
    public double Bottom
    {
        get => _bottom;
        set => _bottom = value;
    }

    /// <inheritdoc />
    public override string ToString()
    {
        // The first label reads "T" but holds the Left value.
        return $"(T: {this.Left}; T: {this.Top}; R: {this.Right}; B: {this.Bottom})";
    }
}
