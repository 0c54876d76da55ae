/*
 * Holds panel-wide options: how many expiration dates to load, the curve type, the price input
 * source, and three optional historical comparison dates with on/off flags. The limit setter and
 * the six historical setters raise their change events only when the new value differs, so
 * assigning the current value sends no notice. The constructor seeds the dates with midnight UTC
 * one, two and three days before now, picks the Price curve and futures-contract input, and sets a
 * limit of 20. The date seeds pass through the setters, but no handler can be attached while the
 * constructor is still running.
 */
using System;
using TradingPlatform.BusinessLayer;

namespace ForwardCurvePanel.BusinessObjects
{
    internal sealed class ForwardCurvePanelSettings
    {
        /// <summary>
        /// Backing field, so the constructor can set the default without raising the change event.
        /// </summary>
        private int limitExpDatesAmount;
        public int LimitExpDatesAmount
        {
            get
            {
                return limitExpDatesAmount;
            }
            set
            {
                // An unchanged value is ignored, so listeners do not reload for nothing.
                if (limitExpDatesAmount != value)
                {
                    limitExpDatesAmount = value;
                    OnLimitExpDatesAmountChanged?.Invoke();
                }
            }
        }
        /// <summary>
        /// Raised after the new value is stored, so handlers read the updated limit.
        /// </summary>
        public event Action OnLimitExpDatesAmountChanged;

        public ForwardCurvePanelCurveType CurveType { get; set; }

        /// <summary>
        /// Price input source setting
        /// </summary>
        public ForwardCurvePanelInputData InputData { get; set; }

        /// <summary>
        /// All three flags start false, so no historical date is active until one is enabled.
        /// </summary>
        private bool historicalDate1Enabled;
        private bool historicalDate2Enabled;
        private bool historicalDate3Enabled;

        private DateTime historyDate1;
        private DateTime historyDate2;
        private DateTime historyDate3;

        public ForwardCurvePanelSettings()
        {
            var date = Core.Instance.TimeUtils.DateTimeUtcNow;
            // Drops the time of day, so the seeded dates fall on whole UTC days.
            date = new DateTime(date.Year, date.Month, date.Day, 0, 0, 0, DateTimeKind.Utc);
            this.HistoryDate1 = date.AddDays(-1);
            this.HistoryDate2 = date.AddDays(-2);
            this.HistoryDate3 = date.AddDays(-3);

            CurveType = ForwardCurvePanelCurveType.Price;
            InputData = ForwardCurvePanelInputData.FuturesContracts;
            // Assigning the field directly bypasses the setter and its event.
            limitExpDatesAmount = 20;
        }

        /// <summary>
        /// Shared by all six historical properties; handlers cannot tell which one changed and must
        /// reread them all.
        /// </summary>
        public event Action OnHistoricalParametersChanged;

        public bool HistoryDate1Enabled
        {
            get
            {
                return historicalDate1Enabled;
            }
            set
            {
                if (value != historicalDate1Enabled)
                {
                    this.historicalDate1Enabled = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }
        public bool HistoryDate2Enabled
        {
            get
            {
                return historicalDate2Enabled;
            }
            set
            {
                if (value != historicalDate2Enabled)
                {
                    this.historicalDate2Enabled = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }

        public bool HistoryDate3Enabled
        {
            get
            {
                return historicalDate3Enabled;
            }
            set
            {
                if (value != historicalDate3Enabled)
                {
                    this.historicalDate3Enabled = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }

        public DateTime HistoryDate1
        {
            get
            {
                return historyDate1;
            }
            set
            {
                // DateTime equality compares ticks only, so a value that differs only in Kind
                // counts as unchanged.
                if (historyDate1 != value)
                {
                    historyDate1 = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }
        public DateTime HistoryDate2
        {
            get
            {
                return historyDate2;
            }
            set
            {
                if (historyDate2 != value)
                {
                    historyDate2 = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }
        public DateTime HistoryDate3
        {
            get
            {
                return historyDate3;
            }
            set
            {
                if (historyDate3 != value)
                {
                    historyDate3 = value;
                    OnHistoricalParametersChanged?.Invoke();
                }
            }
        }
    }
}
