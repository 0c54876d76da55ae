/*
 * Pairs an IndicatorInfo with a display short name and raises OnShortNameChanged only when an
 * assignment actually changes the name; ToString gives the info's name, or null.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace WatchlistPanel
{
    internal class IndicatorDescription
    {
        public IndicatorInfo IndicatorInfo;

        public event Action OnShortNameChanged;

        private string shortName;

        public string ShortName
        {
            get => shortName;
            set
            {
                if (shortName != value)
                {
                    shortName = value;
                    OnShortNameChanged?.Invoke();
                }
            }
        }

        public override string ToString() => IndicatorInfo?.Name;
    }
}
