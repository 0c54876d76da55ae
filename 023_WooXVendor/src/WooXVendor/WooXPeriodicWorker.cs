/*
 * Base class for work that runs on a timer and can also be run on demand. Start arms the timer
 * with interval as its period. Each tick and each RequestRun go through OnTimer, which asks
 * CanRun, calls the derived Execute, logs any exception and records lastRunTime. A timer tick runs
 * Execute only when more than interval has passed since the last run, so a run on demand pushes
 * the next timed run back.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;

namespace WooXVendor;

internal abstract class WooXPeriodicWorker : IDisposable
{
    private readonly Timer timer;

    private bool isStarted;

    protected bool isRequested;

    protected bool isRunning;

    protected DateTime lastRunTime;

    protected TimeSpan interval;

    public WooXPeriodicWorker()
    {
        // Created disabled; nothing runs until Start.
        timer = new Timer(OnTimer, null, -1, -1);
        isStarted = false;
        isRunning = false;
        // Start reads this once for the timer period, so a derived class has to change it before
        // Start for the period to follow.
        interval = TimeSpan.FromSeconds(10.0);
    }

    internal void Start()
    {
        if (!isStarted)
        {
            isStarted = true;
            timer.Change(TimeSpan.Zero, interval);
        }
    }

    private void OnTimer(object state)
    {
        if (!CanRun())
        {
            return;
        }
        try
        {
            isRunning = true;
            Execute();
        }
        catch (Exception ex)
        {
            TradingPlatform.BusinessLayer.Core.Instance.Loggers.Log(ex, a.ab.냚(), LoggingLevel.Error, a.ab.낒());
        }
        finally
        {
            isRunning = false;
            isRequested = false;
            lastRunTime = TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow;
        }
    }

    protected abstract void Execute();

    /// <summary>
    /// Runs OnTimer on a pool thread outside the timer schedule; ignored while a run is in progress
    /// or already requested.
    /// </summary>
    internal virtual void RequestRun()
    {
        if (!isRunning && !isRequested)
        {
            isRequested = true;
            Task.Factory.StartNew(RunNow);
        }
    }

    /// <summary>
    /// A pending request with no run in progress passes at once. Otherwise more than interval must
    /// have passed since lastRunTime: with a 10-second interval, a tick 8 seconds after the last
    /// run is skipped. lastRunTime starts at its default value, so the first tick passes.
    /// </summary>
    protected virtual bool CanRun()
    {
        if (!isRequested || isRunning)
        {
            return TradingPlatform.BusinessLayer.Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - lastRunTime.Ticks > interval.Ticks;
        }
        return true;
    }

    public virtual void Dispose()
    {
        isStarted = false;
        timer?.Dispose();
    }

    private void RunNow()
    {
        OnTimer(null);
    }
}
