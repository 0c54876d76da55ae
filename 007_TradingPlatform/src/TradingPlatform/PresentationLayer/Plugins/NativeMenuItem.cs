using TradingPlatform.BusinessLayer.DataBinding;
using TradingPlatform.BusinessLayer.DataBinding.Extensions;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Represents a menu item in a native context menu.
/// </summary>
public class NativeMenuItem : BindableEntity, ICommandBindableEntity
{
    private string _text;
    private string _imagePath;
    private NativeMenuItemHandler _action;
    private bool _checked;
    /// <summary>
    /// Items start enabled and visible, so a new item shows and responds unless told otherwise.
    /// </summary>
    private bool _enabled = true;
    private bool _focused;
    private Action _focusedChanged;
    private List<NativeMenuItem> _items;
    private Func<List<NativeMenuItem>> _itemsInitizalizationFunc;
    private object _tag;
    private bool _visible = true;
    private string _tooltipKey;
    private NativeMenuClickType _clickType;
    private bool _checkable;
    private System.Windows.Input.ICommand _command;
    private object _commandParameter;

    /// <summary>
    /// The text of the native menu item.
    /// </summary>
    public string Text
    {
        get => _text;
        set => _text = value;
    }

    /// <summary>
    /// The icon (in theme image list) show above the text.
    /// </summary>
    public string ImagePath
    {
        get => _imagePath;
        set => _imagePath = value;
    }

    /// <summary>
    /// The callback that is called when the item is clicked. Will receive the item as the first variable.
    /// </summary>
    public NativeMenuItemHandler Action
    {
        get => _action;
        set => _action = value;
    }

    /// <summary>
    /// Indicates if item is checked.
    /// </summary>
    [Bindable("checked")]
    public bool Checked
    {
        get => _checked;
        set => SetValue(ref _checked, value);
    }

    /// <summary>
    /// Indicates if the item is enabled.
    /// </summary>
    [Bindable("enabled")]
    public bool Enabled
    {
        get => _enabled;
        set => SetValue(ref _enabled, value);
    }

    /// <summary>
    /// Indicates if used is hovering over the element.
    /// </summary>
    public bool Focused
    {
        get => _focused;
        set
        {
            // The handler runs only on an actual change, so setting the same value twice raises
            // nothing.
            if (_focused != value)
            {
                _focused = value;
                _focusedChanged?.Invoke();
            }
        }
    }

    /// <summary>
    /// Allows subscribing to Focused property change.
    /// </summary>
    public event Action FocusedChanged
    {
        add
        {
            Action comparand, original;
            // Lock-free subscription: retries until no other thread changed the delegate between
            // the read and the swap, so concurrent add and remove calls do not lose handlers.
            do
            {
                original = this._focusedChanged;
                comparand = (Action)Delegate.Combine(original, value);
            }

            while (original != Interlocked.CompareExchange(ref _focusedChanged, comparand, original));
        }

        remove
        {
            Action comparand, original;
            do
            {
                original = this._focusedChanged;
                comparand = (Action)Delegate.Remove(original, value);
            }

            while (original != Interlocked.CompareExchange(ref _focusedChanged, comparand, original));
        }
    }

    /// <summary>
    /// Represents the collection of child menu items.
    /// </summary>
    public List<NativeMenuItem> Items
    {
        get => _items;
        set => _items = value;
    }

    /// <summary>
    /// Returns lazy items _items.
    /// </summary>
    public Func<List<NativeMenuItem>> ItemsInitizalizationFunc
    {
        get => _itemsInitizalizationFunc;
        set => _itemsInitizalizationFunc = value;
    }

    /// <summary>
    /// Additional user defined object.
    /// </summary>
    public object Tag
    {
        get => _tag;
        set => _tag = value;
    }

    /// <summary>
    /// Gets or sets a value indicating whether the menu item is visible.
    /// </summary>
    public bool Visible
    {
        get => _visible;
        set => _visible = value;
    }

    /// <summary>
    /// The key used to look up the tooltip text for the menu item.
    /// </summary>
    public string TooltipKey
    {
        get => _tooltipKey;
        set => _tooltipKey = value;
    }

    /// <summary>
    /// Optional action executed on a click. If you define a click type for the children, the click type in the context menu is ignored. 
    /// If you do not define the ClickType, the ClickType in the context menu is used.
    /// </summary>
    public NativeMenuClickType ClickType
    {
        get => _clickType;
        set => _clickType = value;
    }

    /// <summary>
    /// Indicates whether the menu item supports check behavior. If true, the item can be toggled via the user interface.
    /// </summary>
    public bool IsCheckable
    {
        get => _checkable;
        set => _checkable = value;
    }

    /// <summary>
    /// Executes the action and the Command defined by the user.
    /// </summary>
    public void ExecuteAction()
    {
        // The handler is read into a local once, so a concurrent change cannot make it null
        // between the check and the call.
        NativeMenuItemHandler action = this.Action;
        if (action != null)
            action.InvokeSafely(this);

        // The command runs after the handler and gets the item itself when no CommandParameter is
        // set.
        this.TryExecuteCommand(CommandParameter ?? this);
    }

    /// <summary>
    /// The Command defined by the user.
    /// </summary>
    [Bindable("command")]
    public System.Windows.Input.ICommand Command
    {
        get => _command;
        set => SetValue(ref _command, value);
    }

    public object CommandParameter
    {
        get => _commandParameter;
        set => _commandParameter = value;
    }

    /// <inheritdoc />
    public override string ToString()
    {
        // May return null when no text was set.
        return Text;
    }
}
