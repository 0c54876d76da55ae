/*
 * Removes stored history for one symbol, aggregation and time range, one segment at a time, and
 * reports state and progress through events. Start sets the state to Loading, and the state setter
 * then launches a background loop. The loop splits the range by the symbol's download step and
 * calls Core.Instance.RemoveHistory for each segment. It adds each segment's share of the range to
 * the progress and sets Done at the end unless it was cancelled. Stop sets Cancelled, which
 * cancels the token the loop checks before each segment.
 */
namespace HistoricalSymbolsManagerScreenPlugin;

using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

internal sealed class RemoveHistoryTask : IHistoryProcessingTask
{
    private CancellationTokenSource currentSegmentCancellationTokenSource;

    private HistoryTaskStateEnum taskState;

    private float progressPercent;

    private readonly HistoricalSymbol hSymbol;

    private readonly HistoryAggregation aggregation;

    private readonly Interval<DateTime> interval;

    public event Action<HistoryTaskStateEnum> TaskStateChanged;

    public HistoryTaskStateEnum TaskState
    {
        get
        {
            return taskState;
        }
        private set
        {
            // Done is terminal: any later assignment, including one from Stop, is ignored and
            // raises no event.
            if (taskState == HistoryTaskStateEnum.Done)
            {
                return;
            }

            taskState = value;

            switch (taskState)
            {
                case HistoryTaskStateEnum.Loading:
                    // Each assignment of Loading starts another loop with a fresh token source.
                    StartLoop();
                    break;
                case HistoryTaskStateEnum.Cancelled:
                    // The loop sees the cancellation only at the top of its next iteration, so the
                    // segment being removed still finishes.
                    currentSegmentCancellationTokenSource?.Cancel();
                    break;
                case HistoryTaskStateEnum.Done:
                    // Progress is forced to exactly 1 so the final text reads 100 % even if the
                    // summed float fractions fall slightly short.
                    progressPercent = 1;
                    break;
            }
            // The event fires after the side effects above, on whichever thread assigned the
            // state; for Done or a loop-detected cancel, that is the worker thread.
            TaskStateChanged?.Invoke(taskState);
        }
    }

    public string Description
    {
        get
        {
            return $"Remove {hSymbol.Name}, {aggregation}, {interval}";
        }
    }

    public event Action<string> ProgressChanged;

    public string ProgressValue
    {
        get
        {
            // P2 renders the fraction as a percentage with two decimals in the current culture,
            // e.g. 0.25 becomes 25.00 %.
            return progressPercent.ToString("P2");
        }
    }

    public RemoveHistoryTask(HistoricalSymbol hSymbol, HistoryAggregation aggregation, Interval<DateTime> interval)
    {
        this.hSymbol = hSymbol;
        this.aggregation = aggregation;
        this.interval = interval;
    }

    /// <summary>
    /// Cancels any running loop and releases its token source without changing TaskState, so no
    /// state event is raised.
    /// </summary>
    public void Dispose()
    {
        if (currentSegmentCancellationTokenSource != null)
        {
            currentSegmentCancellationTokenSource.Cancel();
            currentSegmentCancellationTokenSource.Dispose();
            currentSegmentCancellationTokenSource = null;
        }
    }

    public void Start()
    {
        TaskState = HistoryTaskStateEnum.Loading;
    }

    public void Stop()
    {
        TaskState = HistoryTaskStateEnum.Cancelled;
    }

    private void StartLoop()
    {
        currentSegmentCancellationTokenSource = new();
        CancellationToken cancellationToken = currentSegmentCancellationTokenSource.Token;

        long intervalLenth = interval.GetLength().Ticks;
        // Segments are sized by the download step the symbol reports for this aggregation.
        Interval<DateTime>[] historyIntervals = interval.Split(hSymbol.GetHistoryDownloadingStep(aggregation), false).ToArray();

        progressPercent = 0;
        ProgressChanged?.Invoke(ProgressValue);

        // Passing the token to StartNew also keeps the loop from starting if cancellation comes
        // before it is scheduled.
        _ = Task.Factory.StartNew(() =>
        {
            foreach (Interval<DateTime> segmentInterval in historyIntervals)
            {
                // A cancelled run breaks out here, and the Done assignment after the loop is
                // skipped.
                if (cancellationToken.IsCancellationRequested)
                {
                    TaskState = HistoryTaskStateEnum.Cancelled;
                    break;
                }

                Core.Instance.RemoveHistory(hSymbol, aggregation, segmentInterval);

                // Each segment adds its tick length divided by the whole range's, e.g. a 10-day
                // range in 1-day segments adds 0.1 per segment.
                progressPercent += segmentInterval.GetLength().Ticks / (float)intervalLenth;

                ProgressChanged?.Invoke(ProgressValue);

                Task.Delay(1, cancellationToken);
            }

            // A cancellation after the last segment also skips Done, leaving the state Cancelled.
            if (!cancellationToken.IsCancellationRequested)
            {
                TaskState = HistoryTaskStateEnum.Done;
            }
        }, cancellationToken);
    }
}
