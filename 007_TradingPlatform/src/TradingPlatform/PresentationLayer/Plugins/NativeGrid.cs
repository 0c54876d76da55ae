namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents definitions of all columns and rows.
/// </summary>
public class NativeGridDefinition
{
    /// <summary>
    /// Public fields with no defaults; both lists are null until assigned.
    /// </summary>
    public List<NativeGridItemDefinitionDefinition> Columns;
    public List<NativeGridItemDefinitionDefinition> Rows;
}

/// <summary>
/// Represents definition of one row or column.
/// </summary>
public class NativeGridItemDefinitionDefinition
{
    private NativeGridItemDefinitionSizeType _sizeType;
    /// <summary>
    /// The default size is 100 both here and in the constructor, so an unset definition gets 100.
    /// </summary>
    private int _size = 100;
    private bool _autoSize;

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeGridItemDefinitionDefinition"/> class.
    /// </summary>
    /// <param name="autoSize">If true width/height computed automatically.</param>
    /// <param name="size">Size value.</param>
    public NativeGridItemDefinitionDefinition(bool autoSize = false, int size = 100)
    {
        // Size is stored even when AutoSize is true.
        this.AutoSize = autoSize;
        this.Size = size;
    }

    /// <summary>
    /// Determines if height or width should be automatically computed based on <see cref="Size"/>
    /// </summary>
    public bool AutoSize
    {
        get => _autoSize;
        set => _autoSize = value;
    }

    /// <summary>
    /// Size in pixel width or height.
    /// </summary>
    public int Size
    {
        get => _size;
        set => _size = value;
    }
    /// <summary>
    /// Specifies the type of size used to measure window elements, such as width or height.
    /// </summary>
    public NativeGridItemDefinitionSizeType SizeType
    {
        get => _sizeType;
        set => _sizeType = value;
    }
}
