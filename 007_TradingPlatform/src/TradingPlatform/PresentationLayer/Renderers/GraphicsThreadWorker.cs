/*
 * Runs one long-running task that calls Draw on each registered BufferedGraphic in turn, pausing
 * 10 ms between passes, until Dispose cancels it. Items are added and removed under a lock on the
 * list. Count lets the owning pool pick the least-loaded worker.
 */
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers;

internal sealed class GraphicsThreadWorker : IDisposable
{
    private CancellationTokenSource _tokenSource;
    private readonly List<BufferedGraphic> _items;

    public int Count => _items.Count;

    public GraphicsThreadWorker()
    {
        _items = new List<BufferedGraphic>();
    }

    public void Start()
    {
        // Calling Start again while running does nothing. After Dispose the token source is null,
        // so Start would launch a new task.
        if (_tokenSource != null)
        {
            return;
        }

        _tokenSource = new CancellationTokenSource();
        CancellationToken token = _tokenSource.Token;
        Task.Factory.StartNew(delegate
        {
            DrawBitmaps(token);
        }, token, TaskCreationOptions.LongRunning, TaskScheduler.Default);
    }

    public void Dispose()
    {
        if (_tokenSource != null)
        {
            _tokenSource.Cancel();
            _tokenSource.Dispose();
            _tokenSource = null;
        }
    }

    public void AddItem(BufferedGraphic graphic)
    {
        lock (_items)
        {
            _items.Add(graphic);
        }
    }

    public void RemoveItem(BufferedGraphic graphic)
    {
        lock (_items)
        {
            _items.Remove(graphic);
        }
    }

    private void DrawBitmaps(CancellationToken ct)
    {
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // Cancellation is checked before each item, so Dispose ends the loop without
                // finishing the current pass.
                for (int i = 0; i < _items.Count; i++)
                {
                    if (ct.IsCancellationRequested)
                    {
                        return;
                    }

                    _items[i].Draw();
                }

                Thread.Sleep(10);
            }
            catch (Exception)
            {
                // A failed pass is not resumed where it stopped. After the pause, the next pass
                // starts again from the first item.
                Thread.Sleep(10);
            }
        }
    }
}
