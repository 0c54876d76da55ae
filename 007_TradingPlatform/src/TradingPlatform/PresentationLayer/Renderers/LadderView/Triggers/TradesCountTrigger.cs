/*
 * Counts trades passed to Process and raises Triggered each time the count reaches TradesCount,
 * then starts counting again from zero. The threshold defaults to 1000 and is exposed as one
 * integer setting with a minimum of 1.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Triggers
{
    class TradesCountTrigger : IAggregationTrigger, IDisposable, ICustomizable
    {
        public int TradesCount
        {
            get
            {
                return tradesCount;
            }
            internal set
            {
                tradesCount = value;
            }
        }
        private int tradesCount;

        public event Action<IAggregationTrigger> Triggered;

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> source = new List<SettingItem>();
                List<SettingItem> settingItemList = source;
                SettingItemInteger settingItemInteger1 = new SettingItemInteger(g.qf.냯넄(), TradesCount);
                settingItemInteger1.Minimum = 1;
                settingItemInteger1.Text = loc._(g.qf.냯냮(), null, g.qf.냯넎());
                settingItemList.Add(settingItemInteger1);
                return source;
            }
            set
            {
                // Looks up the same name key that the getter uses, and ignores a missing item or
                // one that is not an integer setting.
                if (!(value.GetItemByName(g.qf.냯넄()) is SettingItemInteger itemByName))
                    return;
                this.TradesCount = (int) itemByName.Value;
            }
        }

        public TradesCountTrigger()
        {
            this.TradesCount = 1000;
        }

        /// <summary>
        /// Nothing is released, so the counter and any subscribed handlers stay as they were.
        /// </summary>
        public void Dispose()
        {
        }

        public void Process(Last last)
        {
            // The counter is incremented before the check. With TradesCount 3, trades one and two
            // return and trade three fires. A threshold lowered below the current count fires on
            // the next trade.
            this.tradesCounter++;
            if (this.tradesCounter < this.TradesCount)
                return;
            this.Triggered?.Invoke(this);
            // The counter is zeroed after the handlers run, so counting starts over from zero.
            this.Reset();
        }

        public void Reset()
        {
            this.tradesCounter = 0;
        }

        private int tradesCounter;
    }
}
