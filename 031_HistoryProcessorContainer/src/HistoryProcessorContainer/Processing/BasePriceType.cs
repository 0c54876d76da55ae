/*
 * Lists three choices of base price: close, open or typical.
 */
namespace HistoryProcessorContainer.Processing;

internal enum BasePriceType
{
	Close,
	Open,
	Typical
}
