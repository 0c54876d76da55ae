/*
 * Stands for one subscribed table cell, fixed at construction by row, column and provider id, and
 * turns each value it is given into an update message for its topic. Int, long and double values
 * go out as double updates. Booleans and strings go out as string updates built from the raw
 * value. Dates and every other type send the tuple's ready-made string instead.
 */
using System;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Internal
{
  internal class TableCellTopic : TopicBase
  {
    public int RowIndex { get; private set; }
    public int ColumnIndex { get; private set; }
    public string DataProviderId { get; private set; }
    public TableCellTopic(int topicId, Action<RtdMessageDataBase> callback, int rowIndex, int columnIndex, string dataProviderId)
      : base(topicId, callback)
    {
      this.RowIndex = rowIndex;
      this.ColumnIndex = columnIndex;
      this.DataProviderId = dataProviderId;
    }
    /// <summary>
    /// Item1 is the raw value, Item2 the string sent for dates and unhandled types, and Item3 the
    /// declared type. The switch keys on Item3 alone, so a raw value whose runtime type differs
    /// from it falls back to 0, 0L, 0.0, false or null.
    /// </summary>
    public void Update(ValueTuple<object, string, Type> data)
    {
      switch (Type.GetTypeCode(data.Item3))
      {
        case TypeCode.Int32:
          // Null or a value of another runtime type becomes 0 instead of throwing; the int is then
          // widened to double, which is exact for every int.
          int intValue = data.Item1 is int i ? i : 0;
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<double>()
          {
            TopicId = this.TopicId,
            Data = (double)intValue
          });
          break;
        case TypeCode.Int64:
          // Widening to double can lose precision once a long's magnitude exceeds 2^53.
          long longValue = data.Item1 is long l ? l : 0L;
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<double>()
          {
            TopicId = this.TopicId,
            Data = (double)longValue
          });
          break;
        case TypeCode.Double:
          double doubleValue = data.Item1 is double d ? d : 0.0;
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<double>()
          {
            TopicId = this.TopicId,
            Data = doubleValue
          });
          break;
        case TypeCode.Boolean:
          // Sent as the text of bool.ToString(), so "True" or "False"; null or a non-bool value
          // gives "False".
          bool boolValue = data.Item1 is bool b && b;
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<string>()
          {
            TopicId = this.TopicId,
            Data = boolValue.ToString()
          });
          break;
        // Item1 is not read here: the string in Item2 is forwarded as it stands.
        case TypeCode.DateTime:
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<string>()
          {
            TopicId = this.TopicId,
            Data = data.Item2
          });
          break;
        case TypeCode.String:
          // The as operator gives null for a non-string value, so the update then carries null
          // data.
          string text = data.Item1 as string;
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<string>()
          {
            TopicId = this.TopicId,
            Data = text
          });
          break;
        // Covers every other type code, including Object and Empty, which Type.GetTypeCode returns
        // for a null Item3.
        default:
          MessageCallback?.Invoke((RtdMessageDataBase)new RtdMessageDataUpdate<string>()
          {
            TopicId = this.TopicId,
            Data = data.Item2
          });
          break;
      }
    }
  }
}
