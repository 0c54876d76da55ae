/*
 * Owns the shared one-second timer plus the time-zone and time-format services. On every tick it
 * asks the time-zone service whether the terminal zone changed, and if so it raises
 * OnTerminalTimeZoneChanged on the timer's thread. The timer is not started here, so the owner
 * must call Timer.Start for the check to run.
 */
using System;

namespace ExchangeTimesPanel.Models
{
    internal class ServiceCollection : IDisposable
    {
        internal CustomTimer Timer { get; private set; }
        internal TerminalTimeZoneService TerminalTimeZone { get; private set; }
        internal TimeFormatService TimeFormat { get; private set; }
        
        internal event Action OnTerminalTimeZoneChanged;
        internal event Action OnTimeFormatOfDayChanged;

        public ServiceCollection()
        {
            Timer = new CustomTimer();
            Timer.OnNextSecond += Timer_OnNextSecond;
            TerminalTimeZone = new TerminalTimeZoneService();
            TimeFormat = new TimeFormatService();
        }

        private void Timer_OnNextSecond()
        {
            if (((IService)TerminalTimeZone).IsChanged())
                OnTerminalTimeZoneChanged?.Invoke();
            
        }

        public void Dispose()
        {
            Timer.Stop();
            Timer.OnNextSecond -= Timer_OnNextSecond;
            Timer.Dispose();
        }
    }
}
