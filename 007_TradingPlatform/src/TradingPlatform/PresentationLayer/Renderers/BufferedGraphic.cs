/*
 * Double-buffers drawing for one control. A shared static worker calls Draw repeatedly. Each call
 * that finds IsDirty set while the control is displayed does four things: it paints the working
 * bitmap through the prepare callback, turns it into a GDI bitmap handle in CurrentImage, flips to
 * the other bitmap, and calls the render callback. Resize only records a requested size under a
 * lock, and Draw reallocates both bitmaps to that size before its next paint. The handle made one
 * frame earlier stays in _oldImage and is freed on the next paint, so at most two handles are
 * alive at once.
 */
using System.Drawing;
using System.Drawing.Imaging;

namespace TradingPlatform.PresentationLayer.Renderers;

public class BufferedGraphic : IDisposable
{
    public IntPtr CurrentImage;
    public bool IsDirty;
    /// <summary>
    /// One-shot callback. Draw takes it and clears it before painting, then runs it after the
    /// render callback and ignores any exception it throws.
    /// </summary>
    public Action AfterPaintCall;
    private Bitmap bufferedImg1;
    private Bitmap bufferedImg2;
    private bool workingBufferIsSecond;
    /// <summary>
    /// Set while Draw runs. A Draw that enters meanwhile returns at once, and WaitForFinishDrawing
    /// polls this flag.
    /// </summary>
    private bool imgIsDrawing;
    private Size _bufferedSize;
    private Size _workingSize;
    private readonly object _sizeLock;
    private Action<Graphics> PrepareImage;
    private Action RenderImage;
    private Action<IntPtr> DisposeImage;
    private Func<bool> IsDisplayed;
    private IntPtr _oldImage;
    private BufferedGraphicRequiredThreadType _requiredThreadType;

    /// <summary>
    /// One worker is shared by every instance and is created by the static constructor.
    /// </summary>
    private static readonly TradingThreadWorker worker;

    public BufferedGraphicRequiredThreadType RequiredThreadType
    {
        get => _requiredThreadType;
        private set => _requiredThreadType = value;
    }

    static BufferedGraphic()
    {
        worker = new TradingThreadWorker();
    }

    public BufferedGraphic(Action<Graphics> PrepareImageFunc, Action RenderImageFunc, Action<IntPtr> DisposeImageFunc, Func<bool> IsDisplayedFunc, BufferedGraphicRequiredThreadType requiredThreadType)
    {
        PrepareImage = PrepareImageFunc;
        RenderImage = RenderImageFunc;
        DisposeImage = DisposeImageFunc;
        IsDisplayed = IsDisplayedFunc;
        // Both sizes start equal, so no real bitmaps are allocated until Resize records a
        // different size.
        bufferedImg1 = new Bitmap(1, 1);
        bufferedImg2 = new Bitmap(1, 1);
        _bufferedSize = new Size(1, 1);
        _workingSize = new Size(1, 1);
        _sizeLock = new object();
        _oldImage = IntPtr.Zero;
        RequiredThreadType = requiredThreadType;
        // Registering can start Draw calls right away, so every field above must be set before
        // this line.
        worker.AddItem(this);
    }

    public void Dispose()
    {
        // Unregister first so the worker stops scheduling this instance before its handles and
        // bitmaps are released.
        worker.RemoveItem(this);
        if (DisposeImage != null)
        {
            if (CurrentImage != IntPtr.Zero)
            {
                DisposeImage(CurrentImage);
                CurrentImage = IntPtr.Zero;
            }

            if (_oldImage != IntPtr.Zero)
            {
                DisposeImage(_oldImage);
                _oldImage = IntPtr.Zero;
            }
        }

        AfterPaintCall = null;
        RenderImage = null;
        PrepareImage = null;
        IsDisplayed = null;
        DisposeImage = null;
        try
        {
            if (bufferedImg1 != null)
            {
                bufferedImg1.Dispose();
                bufferedImg1 = null;
            }
        }
        catch
        {
        }

        try
        {
            if (bufferedImg2 != null)
            {
                bufferedImg2.Dispose();
                bufferedImg2 = null;
            }
        }
        catch
        {
        }
    }

    internal void Draw()
    {
        if (imgIsDrawing)
        {
            return;
        }

        imgIsDrawing = true;
        try
        {
            // Copy the requested size and mark it as applied in one locked step, so a Resize that
            // lands afterwards is picked up on a later pass. The old bitmaps are disposed only
            // after both replacements exist.
            if (_bufferedSize != _workingSize)
            {
                Size workingSize = Size.Empty;
                lock (_sizeLock)
                {
                    workingSize = _workingSize;
                    _bufferedSize = _workingSize;
                }

                Bitmap bitmap = bufferedImg1;
                Bitmap bitmap2 = bufferedImg2;
                bufferedImg1 = new Bitmap(workingSize.Width, workingSize.Height, PixelFormat.Format24bppRgb);
                bufferedImg2 = new Bitmap(workingSize.Width, workingSize.Height, PixelFormat.Format24bppRgb);
                bitmap.Dispose();
                bitmap2.Dispose();
            }

            if (IsDirty && IsDisplayed())
            {
                // The callback and the dirty flag are taken before painting, so a caller that sets
                // IsDirty again during this paint gets another frame on a later pass.
                Action afterPaintCall = AfterPaintCall;
                AfterPaintCall = null;
                IsDirty = false;
                // Paint into the buffer that was not shown last. For example, with
                // workingBufferIsSecond false, this frame uses bufferedImg1 and the next uses
                // bufferedImg2.
                Bitmap bitmap3 = (workingBufferIsSecond ? bufferedImg2 : bufferedImg1);
                Graphics graphics = Graphics.FromImage(bitmap3);
                PrepareImage(graphics);
                graphics.Dispose();
                // Trace over three frames A, B and C: A is freed when C is painted, B then sits in
                // _oldImage, and C is in CurrentImage.
                if (_oldImage != IntPtr.Zero)
                {
                    DisposeImage(_oldImage);
                    _oldImage = IntPtr.Zero;
                }

                _oldImage = CurrentImage;
                CurrentImage = bitmap3.GetHbitmap();
                workingBufferIsSecond = !workingBufferIsSecond;
                RenderImage?.Invoke();
                try
                {
                    if (afterPaintCall != null)
                    {
                        afterPaintCall();
                    }
                }
                catch
                {
                }
            }
        }
        catch
        {
        }

        // Reached even after an exception, because the catch above swallows everything, so the
        // next Draw is not blocked.
        imgIsDrawing = false;
    }

    public void Resize(int w, int h)
    {
        // Non-positive sizes are ignored, which keeps the last valid size.
        if (w > 0 && h > 0)
        {
            lock (_sizeLock)
            {
                _workingSize = new Size(w, h);
            }
        }
    }

    public void WaitForFinishDrawing()
    {
        int i = 0;
        // Gives up after 100 polls of 10 ms each, about one second, whether or not drawing has
        // finished.
        while (imgIsDrawing && i < 100)
        {
            i++;
            Thread.Sleep(10);
        }
    }
}
