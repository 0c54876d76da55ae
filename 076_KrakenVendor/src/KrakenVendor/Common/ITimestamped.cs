/*
 * Declares a read-only decimal Timestamp property that implementing types expose.
 */
#nullable disable
namespace KrakenVendor.Common;

internal interface ITimestamped
{
  decimal Timestamp { get; }
}
