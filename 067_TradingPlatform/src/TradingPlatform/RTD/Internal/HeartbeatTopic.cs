/*
 * Publishes a counter that goes up by one on every timer tick as a double update to its topic's
 * message callback, every five seconds. The timer is a thread-pool timer that starts at once and
 * is released in Dispose before the base cleanup.
 */
using System;
using System.Threading;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Internal
{
  internal sealed class HeartbeatTopic : TopicBase, IDisposable
  {
    private readonly Timer timer;
    private long counter;

    public HeartbeatTopic(int topicId, Action<RtdMessageDataBase> callback)
      : base(topicId, callback) {
      // A due time of 0 makes the first tick, with counter 1, fire right away; later ticks come
      // every 5000 ms.
      this.timer = new Timer(new TimerCallback(this.OnTimer), (object)null, 0, 5000);
    }
    private void OnTimer(object state) {
      ++this.counter;
      RtdMessageDataUpdate<double> dataUpdate = new RtdMessageDataUpdate<double>();
      dataUpdate.TopicId = this.TopicId;
      dataUpdate.Data = (double) this.counter;
      this.MessageCallback?.Invoke((RtdMessageDataBase) dataUpdate);
    }
    public override void Dispose()
    {
      this.timer?.Dispose();
      base.Dispose();
    }
  }
}
