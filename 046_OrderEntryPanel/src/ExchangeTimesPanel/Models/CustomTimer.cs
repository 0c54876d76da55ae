/*
 * Raises OnNextSecond on each one-second tick of a repeating System.Timers.Timer, and also raises
 * OnNextMinute when that tick lands in second zero of the UTC clock. Handlers run on a thread-pool
 * thread. Nothing ticks until Start is called, and Dispose stops the timer, unhooks it and
 * releases it.
 */
using System;
using System.Timers;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using Timer = System.Timers.Timer;

namespace ExchangeTimesPanel.Models
{
    internal class CustomTimer: IDisposable
    {
        private readonly Timer timer;

        internal event Action OnNextMinute;
        internal event Action OnNextSecond;

        public CustomTimer()
        {
            timer = new Timer()
            {
                Interval = 1000,
                AutoReset = true
            };

            timer.Elapsed += CustomTimer_Elapsed;
        }

        private void CustomTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                OnNextSecond?.Invoke();

                // Ticks drift, so a minute in which no tick lands on second zero raises no
                // OnNextMinute.
                if (DateTime.UtcNow.TimeOfDay.Seconds.Equals(0))
                    OnNextMinute?.Invoke();                
            }
            catch (Exception ex)
            {
                // Handler exceptions are logged here instead of escaping onto the timer thread.
                Core.Instance.Loggers.Log(ex, LoggingLevel.Error);
            }
        }

        internal void Start()
        {
            timer.Start();
        }

        internal void Stop()
        {
            timer.Stop();
        }

        public void Dispose()
        {
            timer.Stop();
            timer.Elapsed -= CustomTimer_Elapsed;
            timer.Dispose();
        }
    }
}
