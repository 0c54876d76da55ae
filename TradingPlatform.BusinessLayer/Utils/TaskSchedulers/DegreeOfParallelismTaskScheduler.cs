namespace TradingPlatform.BusinessLayer.Utils.TaskSchedulers;

/// <summary>A task scheduler that runs at most the given number of its tasks at a time, on thread-pool threads, in order.</summary>
public sealed class DegreeOfParallelismTaskScheduler : TaskScheduler
{
    private readonly LinkedList<Task> tasks = new();
    private readonly int maxDegreeOfParallelism;
    private int running;

    public DegreeOfParallelismTaskScheduler(int maxDegreeOfParallelism)
    {
        if (maxDegreeOfParallelism < 1)
            throw new ArgumentOutOfRangeException(nameof(maxDegreeOfParallelism));
        this.maxDegreeOfParallelism = maxDegreeOfParallelism;
    }

    public override int MaximumConcurrencyLevel => this.maxDegreeOfParallelism;

    protected override void QueueTask(Task task)
    {
        lock (this.tasks)
        {
            this.tasks.AddLast(task);
            if (this.running >= this.maxDegreeOfParallelism)
                return;
            this.running++;
        }
        ThreadPool.UnsafeQueueUserWorkItem(_ => this.RunQueued(), null);
    }

    private void RunQueued()
    {
        while (true)
        {
            Task next;
            lock (this.tasks)
            {
                if (this.tasks.Count == 0)
                {
                    this.running--;
                    return;
                }
                next = this.tasks.First.Value;
                this.tasks.RemoveFirst();
            }
            this.TryExecuteTask(next);
        }
    }

    // Tasks run only on the scheduler's own workers, so the limit holds.
    protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued) => false;

    protected override bool TryDequeue(Task task)
    {
        lock (this.tasks)
            return this.tasks.Remove(task);
    }

    protected override IEnumerable<Task> GetScheduledTasks()
    {
        lock (this.tasks)
            return this.tasks.ToArray();
    }
}
