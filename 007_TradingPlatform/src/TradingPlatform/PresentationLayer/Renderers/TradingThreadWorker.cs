/*
 * Pools GraphicsThreadWorker instances and assigns each BufferedGraphic to one of them.
 * Main-thread and low-priority items always go to the first two workers, which live as long as the
 * pool. Each other item gets a new worker until the pool reaches max(ProcessorCount, 3) workers;
 * after that, items go to the extra worker with the fewest items. RemoveItem disposes any extra
 * worker that ends up empty.
 */
namespace TradingPlatform.PresentationLayer.Renderers;

/// <summary>
/// Slot 0 is for main-thread items and slot 1 for low-priority ones; extra threads are added up to
/// the processor count, and at least one.
/// </summary>
internal sealed class TradingThreadWorker
{
    private readonly List<GraphicsThreadWorker> _threads;

    public TradingThreadWorker()
    {
        // Both fixed workers start at once.
        _threads = new List<GraphicsThreadWorker> { new (), new () };
        _threads.ForEach(x => x.Start());
    }

    public void AddItem(BufferedGraphic graphic)
    {
        lock (_threads)
        {
            GraphicsThreadWorker thread;
            if (graphic.RequiredThreadType == BufferedGraphicRequiredThreadType.MainThread)
            {
                thread = _threads[0];
            }
            else if (graphic.RequiredThreadType == BufferedGraphicRequiredThreadType.LowPriority)
            {
                thread = _threads[1];
            }
            else if (_threads.Count < Math.Max(Environment.ProcessorCount, 3))
            {
                thread = new GraphicsThreadWorker();
                thread.Start();
                _threads.Add(thread);
            }
            else
            {
                // All workers except the first two are compared. On equal counts the later worker
                // wins, because min is kept only when strictly smaller. For example, with 4
                // processors the limit is 4: workers 2 and 3 are created for the first two such
                // items, and later items go to whichever has fewer. With 1 or 2 processors there
                // is one extra worker, and it takes them all.
                thread = _threads.TakeLast(_threads.Count - 2).Aggregate((min, next) => min.Count < next.Count ? min : next);
            }
            thread.AddItem(graphic);
        }
    }

    public void RemoveItem(BufferedGraphic graphic)
    {
        lock (_threads)
        {
            List<GraphicsThreadWorker> list = new List<GraphicsThreadWorker>();
            // The item is removed from every worker, since the pool does not record which worker
            // holds it.
            foreach (GraphicsThreadWorker thread in _threads)
            {
                thread.RemoveItem(graphic);
                // Only extra workers are retired. They are collected and removed after the loop,
                // because removing them inside the foreach would break the enumeration.
                if (thread.Count == 0 && _threads.IndexOf(thread) > 1)
                {
                    list.Add(thread);
                    thread.Dispose();
                }
            }

            foreach (GraphicsThreadWorker item in list)
            {
                _threads.Remove(item);
            }
        }
    }
}
