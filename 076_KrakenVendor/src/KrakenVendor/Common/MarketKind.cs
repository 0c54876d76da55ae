/*
 * Enumerates two market kinds, Spot and Futures, with default values 0 and 1.
 */
namespace KrakenVendor.Common;

internal enum MarketKind
{
  Spot,
  Futures,
}
