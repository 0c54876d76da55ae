/*
 * Enumerates two order sides, Buy and Sell, with default values 0 and 1.
 */
namespace KrakenVendor.Common;

internal enum OrderSideKind
{
  Buy,
  Sell,
}
