using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

/// <summary>
/// Provides data for events that occur when a form is closing.
/// </summary>
/// <remarks>The NativeCancelEventArgs class extends the standard EventArgs class to provide information and
/// control for a form closing operation. Use the Cancel property to prevent the form from closing if necessary,
/// and inspect the Context to determine the closing context.</remarks>
public class NativeCancelEventArgs : EventArgs
{
    private bool _cancel;
    private PluginClosingContext _closeContext;

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeCancelEventArgs"/> class.
    /// </summary>
    public NativeCancelEventArgs() : this(false)
    {
    }

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeCancelEventArgs"/> class using the cancel event value specified.
    /// </summary>
    /// <param name="cancel">Indicates if cancel event should be performed.</param>
    public NativeCancelEventArgs(bool cancel)
    {
        // The parameterless constructor passes false, so closing goes ahead unless a handler sets
        // Cancel.
        _cancel = cancel;
    }

    /// <summary>
    /// Gets or sets a value indicating whether the event should be canceled.
    /// </summary>
    public bool Cancel
    {
        get => _cancel;
        set => _cancel = value;
    }
    /// <summary>
    /// The custom context provider to allow custom validation/checking based on the closing context information.
    /// </summary>
    public PluginClosingContext Context 
    { 
        // Stays null unless a caller assigns it.
        get => _closeContext; 
        set => _closeContext = value;
    }
}

/// <summary>
/// Represents event arguments for a native window movement cancellation operation, extending the base cancellation
/// event arguments with additional movement-specific behaviors.
/// </summary>
public class NativeMovingCancelEventArgs : NativeCancelEventArgs
{
    /// <summary>
    /// Defaults to true, so mouse capture is released unless a handler sets it to false.
    /// </summary>
    private bool _releaseMouseCapture = true;

    /// <summary>
    /// Initializes a new instance of the <see cref="NativeMovingCancelEventArgs"/> class.
    /// </summary>
    public NativeMovingCancelEventArgs()
    {
    }

    /// <summary>
    /// Gets or sets a value indicating whether the mouse capture should be released after the current operation
    /// completes.
    /// </summary>
    public bool ReleaseMouseCapture
    {
        get => _releaseMouseCapture;
        set => _releaseMouseCapture = value;
    }
}
