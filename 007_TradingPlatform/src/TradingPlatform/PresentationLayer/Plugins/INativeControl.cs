using TradingPlatform.BusinessLayer.DataBinding;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access to all native control.
    /// </summary>
    public interface INativeControl: IBound, IPointToScreen
    {
        /// <summary>
        /// This method is focusing of the control.
        /// </summary>
        bool Focus();

        /// <summary>
        /// Return native layout of control.
        /// </summary>
        INativeLayout Layout { get; }

        /// <summary>
        /// Property is determine focused of the control.
        /// </summary>
        bool FocusedNative { get; }

        /// <summary>
        /// Determines whether the control is enabled.
        /// </summary>
        bool IsEnabled { get; set; }
    }
}
