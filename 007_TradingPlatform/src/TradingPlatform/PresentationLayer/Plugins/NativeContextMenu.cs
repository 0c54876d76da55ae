namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents a native context menu with a collection of menu items and positioning information.
/// </summary>
public class NativeContextMenu
{
    private List<NativeMenuItem> _items;
    private Point _position;
    private ContextMenuType _type;
    private object _tag;
    private Action _onClosedCallback;

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeContextMenu"/> class.
    /// </summary>
    /// <param name="items">Menu items.</param>
    public NativeContextMenu(params NativeMenuItem[] items)
    {
        // The array is copied into a new list, so later changes to the passed array do not reach
        // Items.
        Items = new List<NativeMenuItem>(items);
    }

    /// <summary>
    /// Collection of items to display in the context menu.
    /// </summary>
    public List<NativeMenuItem> Items
    {
        get => _items;
        set => _items = value;
    }

    /// <summary>
    /// The position where the context menu should be displayed.
    /// </summary>
    public Point Position
    {
        get => _position;
        set => _position = value;
    }

    /// <summary>
    /// Optional context type of the context menu.
    /// </summary>
    public ContextMenuType MenuType
    {
        get => _type;
        set => _type = value;
    }

    /// <summary>
    /// Optional user data of the context menu.
    /// </summary>
    public object Tag
    {
        get => _tag;
        set => _tag = value;
    }

    /// <summary>
    /// Callback that should be called when the native context menu closed.
    /// </summary>
    public Action OnClosedCallback
    {
        get => _onClosedCallback;
        set => _onClosedCallback = value;
    }

    /// <summary>
    /// Checks <see cref="NativeMenuSeparator"/> elements in the list of <see cref="NativeMenuItem" />.
    /// </summary>
    /// <param name="menu">The list of native menu items.</param>
    public static void CheckExcessSeparator(List<NativeMenuItem> menu)
    {
        // Hides separators that would show with nothing visible between them or at either end.
        // Items are only hidden, never removed, and submenus are cleaned recursively first.
        bool wasVisibleItem = false;
        NativeMenuItem item = null;

        for (int i = 0; i < menu.Count; i++)
        {
            item = menu[i];
            if (item is not NativeMenuSeparator)
            {
                if (item.Items != null && item.Items.Count > 0)
                    NativeContextMenu.CheckExcessSeparator(item.Items);

                if (item.Visible)
                    wasVisibleItem = true;
            }
            else if (item is NativeMenuSeparator)
            {
                // A separator is hidden when no visible item came since the last separator or the
                // start, or when it is the last entry.
                if (!wasVisibleItem || i == menu.Count - 1)
                    item.Visible = false;
                wasVisibleItem = false;
            }
        }

        // Trailing pass: hides every separator after the last visible item, including ones that
        // followed hidden items.
        for (int i = menu.Count - 1; i >= 0; i--)
        {
            item = menu[i];
            if (item is not NativeMenuSeparator && item.Visible)
                break;
            else if (item is NativeMenuSeparator)
                item.Visible = false;
        }

        // Leading pass: hides every separator before the first visible item.
        for (int i = 0; i < menu.Count; i++)
        {
            item = menu[i];
            if (item is not NativeMenuSeparator && item.Visible)
                break;
            else if (item is NativeMenuSeparator)
                item.Visible = false;
        }
    }
}
