/*
 * A two-value switch that turns reversal handling off or on.
 */
namespace HistoryProcessorContainer.Processing;

internal enum ReversalMode
{
	Disabled,
	Enabled
}
