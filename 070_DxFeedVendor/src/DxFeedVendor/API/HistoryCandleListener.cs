/*
 * Collects one snapshot of history candles and lets a caller block until it arrives. The caller
 * sets FromTime and ToTime, then calls WaitForResponse. OnCandleSnapshot copies the candles that
 * fall inside that window into Responce and sets IsFinished. IsFinished is the flag the callback
 * and the waiting thread share, and setting it ends the wait.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using TradingPlatform.BusinessLayer;
using com.dxfeed.api;
using com.dxfeed.api.events;

namespace DxFeedVendor.API;

public class HistoryCandleListener : IDxCandleSnapshotListener
{
	/// <summary>
	/// This is thirty seconds in ticks: 30,000 ms × 10,000 ticks per ms = 300,000,000, which is
	/// compared with the elapsed DateTime ticks.
	/// </summary>
	public static long TOTAL_TIMEOUT = (long)TimeSpan.FromSeconds(30).TotalMilliseconds * TimeSpan.TicksPerMillisecond;

	private DateTime startTime;
	private bool isFinished;
	private bool isDisposed;
	private List<IDxCandle> responce = new();
	private DateTime fromTime;
	private DateTime toTime;

	public bool IsFinished
	{
		get => isFinished;
		private set => isFinished = value;
	}

	public bool IsDisposed
	{
		get => isDisposed;
		internal set => isDisposed = value;
	}

	public List<IDxCandle> Responce
	{
		get => responce;
		private set => responce = value;
	}

	public DateTime FromTime
	{
		get => fromTime;
		internal set => fromTime = value;
	}

	public DateTime ToTime
	{
		get => toTime;
		internal set => toTime = value;
	}

	public HistoryCandleListener()
	{
		Responce = [];
		IsFinished = false;
		IsDisposed = false;
	}

	internal void WaitForResponse(CancellationToken token)
	{
		startTime = Core.Instance.TimeUtils.DateTimeUtcNow;

		// Polls every 300 ms until the token is cancelled, a snapshot arrives or 30 s pass. Any
		// exit marks the listener finished, so a snapshot that arrives later is ignored.
		while (!token.IsCancellationRequested && !IsFinished && Core.Instance.TimeUtils.DateTimeUtcNow.Ticks - startTime.Ticks < TOTAL_TIMEOUT)
			Thread.Sleep(300);

		IsFinished = true;
	}

	public void OnCandleSnapshot<TB, TE>(TB buf) where TB : IDxEventBuf<TE> where TE : IDxCandle
	{
		if (IsFinished) return;

		foreach (var events in buf)
		{
			// A bound left at default turns off that side of the window. Both bounds are
			// inclusive, so a candle stamped exactly at FromTime or ToTime is kept.
			if (FromTime != default && events.Time < FromTime) continue;
			if (ToTime != default && events.Time > ToTime) continue;
			Responce.Add(events);
		}

		// Only the first snapshot is taken. An empty buffer still ends the wait, leaving Responce
		// empty.
		IsFinished = true;
	}
}
