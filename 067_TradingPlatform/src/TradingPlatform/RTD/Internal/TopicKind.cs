/*
 * Lists topic categories; Undefined is the default, with value zero.
 */
namespace TradingPlatform.RTD.Internal
{
  internal enum TopicKind
  {
    Undefined,
    Quote,
    Account,
    Order,
    Table,
    Heartbeat,
  }
}
