using System;
using System.Drawing;
using TradingPlatform.BusinessLayer.Native;

namespace TradingPlatform.PresentationLayer.Plugins
{
    /// <summary>
    /// This interface is provide access rendering control in window layer.
    /// </summary>
    public interface IRenderingNativeControl : INativeControl, IDisposeImage, IModifierKeys, ITooltip
    {
        /// <summary>
        /// Render by image from pointer in memory. Can use for <see cref="System.Drawing.Bitmap"/>.
        /// </summary>
        /// <param name="imageDescriptor">Pointer to the image. Image should be allocated via <see cref="System.Runtime.InteropServices.NativeMemory.Alloc(nuint)"/>.</param>
        /// <remarks>Raw, uncompressed. Currently supports only 32ARGB (24+8alpha) pixel format.</remarks>
        void RenderImage(nint imageDescriptor);
        
        /// <summary>
        /// This event is raised when mouse button is pressed down.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseDownNative;

        /// <summary>
        /// This event is raised when mouse is moving.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseMoveNative;

        /// <summary>
        /// This event is raised when mouse button is released.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseUpNative;

        /// <summary>
        /// This event is raised when mouse wheel is scrolled.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseWheelNative;

        /// <summary>
        /// This event is raised when mouse single button down.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseClickNative;

        /// <summary>
        /// Called when the cursor enters the area of a control.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseEnterNative;

        /// <summary>
        /// Called when the cursor leaves the area of a control.
        /// </summary>
        event Action<NativeMouseEventArgs> MouseLeaveNative;

        /// <summary>
        /// This event is raised when the size of the control is changed.
        /// </summary>
        event Action Resize;

        /// <summary>
        /// This event is raised when the theme is changed.
        /// </summary>
        event Action OnThemeChangedEvent;

        /// <summary>
        /// This property is defines cursor style for control.
        /// </summary>
        NativeCursors CursorNative { get; set; }

        /// <summary>
        /// This method is provides exclusive mouse input to control.
        /// </summary>
        bool CaptureMouse();

        /// <summary>
        /// This method is remove exclusive mouse input to control.
        /// </summary>
        void ReleaseMouseCapture();

        /// <summary>
        /// This property determines whether you want to display a Render, a Web Browser Register, or not display at all.
        /// This value can be constant.
        /// </summary>
        bool Visible { get; set; }

        /// <summary>
        /// Returns a value that indicates whether the control is actually visible to the user.
        /// </summary>
        bool IsDisplayed();
    }
}
