/*
 * Base for renderers that paint off-screen. A subclass draws in DrawBitmap, which BufferedGraphic
 * calls from its worker thread before handing the result to the base renderer's Refresh. Frames
 * are produced only while both the window and its native control report being displayed.
 */
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.PresentationLayer.Plugins;
using g;

namespace TradingPlatform.PresentationLayer.Renderers;

public abstract class BackgroundRenderer : Renderer
{
    private readonly INativeWindow _window;

    protected readonly BufferedGraphic bg;

    protected BackgroundRenderer(INativeWindow window, BufferedGraphicRequiredThreadType threadType) : base(window.CreateRenderingControl(qf.RENDERING_CONTROL_NAME()))
    {
        _window = window;
        bg = new BufferedGraphic(DrawBitmap, Refresh, NativeControl.DisposeImage, IsDisplayed, threadType);
    }

    public override void Dispose()
    {
        // Errors from disposing the buffer are logged so that base.Dispose still runs.
        try
        {
            bg?.Dispose();
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }

        base.Dispose();
    }

    private bool IsDisplayed()
    {
        return _window.IsDisplayed && NativeControl.IsDisplayed();
    }

    protected abstract void DrawBitmap(Graphics obj);
}
