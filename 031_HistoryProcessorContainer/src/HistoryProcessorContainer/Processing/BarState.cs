/*
 * Lists the states a bar can be in: none, pending or completed.
 */
namespace HistoryProcessorContainer.Processing;

internal enum BarState
{
	None,
	Pending,
	Completed
}
