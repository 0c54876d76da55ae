/*
 * Raises Triggered when trade prices move at least PriceTicks ticks away from a reference price.
 * Process takes the first trade's price as the reference and measures each later price against it
 * with CurrentSymbol.CalculateTicks. After firing, it moves the reference to the triggering price.
 * Reset clears the reference, and with no symbol trades are ignored. PriceTicks defaults to 20 and
 * is exposed as one integer setting with a minimum of 1.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Triggers
{
    class PriceTicksTrigger : IAggregationTrigger, IDisposable, ICustomizable, ICurrentSymbol
    {
        private int priceTicks;
        private Symbol currentSymbol;
        /// <summary>
        /// Null means no reference price yet; the next processed trade becomes the reference.
        /// </summary>
        internal double? lastPrice;

        public int PriceTicks
        {
            get
            {
                return priceTicks;
            }
            internal set
            {
                priceTicks = value;
            }
        }
        public Symbol CurrentSymbol
        {
            get
            {
                return currentSymbol;
            }
            set
            {
                currentSymbol = value;
            }
        }
        public event Action<IAggregationTrigger> Triggered;

        public IList<SettingItem> Settings
        {
            get
            {
                List<SettingItem> source = new List<SettingItem>();
                List<SettingItem> settingItemList = source;
                SettingItemInteger settingItemInteger1 = new SettingItemInteger(g.qf.냯냴(), PriceTicks);
                settingItemInteger1.Minimum = 1;
                settingItemInteger1.Text = loc._(g.qf.냯냖(), null, g.qf.냯넎());
                settingItemList.Add(settingItemInteger1);
                return source;
            }
            set
            {
                // Looks up the same name key that the getter uses. It does nothing if the item is
                // missing or is not an integer setting.
                if (!(value.GetItemByName(g.qf.냯냴()) is SettingItemInteger itemByName))
                    return;
                this.PriceTicks = (int) itemByName.Value;
            }
        }

        public PriceTicksTrigger()
        {
            this.PriceTicks = 20;
        }

        public void Dispose()
        {
            // Clearing the symbol makes later Process calls return early, but lastPrice is kept.
            this.CurrentSymbol = null;
        }

        public void Process(Last last)
        {
            if (this.CurrentSymbol == null)
                return;
            if (!this.lastPrice.HasValue)
                this.lastPrice = new double?(last.Price);
            // Abs makes moves in either direction count. For example, a tick count of -20 or 20
            // meets the default of 20, while 19 returns without firing.
            if (System.Math.Abs(this.CurrentSymbol.CalculateTicks(last.Price, this.lastPrice.Value)) < this.PriceTicks)
                return;
            // Handlers run before the reference moves, and the new reference is the triggering
            // trade's price.
            this.Triggered?.Invoke(this);
            this.lastPrice = new double?(last.Price);
        }

        public void Reset()
        {
            this.lastPrice = new double?();
        }
    }
}
