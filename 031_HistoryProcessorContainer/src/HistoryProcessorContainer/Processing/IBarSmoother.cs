/*
 * A contract that takes bars through Add and returns a smoothed bar from Smooth, over a fixed
 * period.
 */
using TradingPlatform.BusinessLayer;

namespace HistoryProcessorContainer.Processing;

internal interface IBarSmoother
{
	int SmoothingPeriod { get; }

	void Add(HistoryItemBar bar);

	HistoryItemBar Smooth(HistoryItemBar bar);
}
