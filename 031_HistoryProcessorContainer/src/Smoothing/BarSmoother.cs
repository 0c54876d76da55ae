/*
 * Smooths a stream of OHLC bars over a fixed period. The base class keeps a queue that never holds
 * more than one period of bars. The derived classes return null until that queue is full, then
 * produce bars whose High, Open, Close and Low are averaged, with times taken from the bar passed
 * to Smooth. For each bar the caller runs AddBar and then Smooth, since the exponential and
 * smoothed variants write into objects that AddBar creates. Those two seed from a simple average
 * of the first full queue, then stop queuing and carry state from their last result.
 */
namespace Smoothing
{
    using System.Collections.Generic;
    using System.Linq;
    using TradingPlatform.BusinessLayer;

    internal abstract class BarSmoother : Infrastructure.ComponentBase
    {
        private Queue<HistoryItemBar> barQueue;
        private int smoothingPeriod;

        protected Queue<HistoryItemBar> bars
        {
            get => this.barQueue;
            private set => this.barQueue = value;
        }

        public int SmoothingPeriod
        {
            get => this.smoothingPeriod;
            private set => this.smoothingPeriod = value;
        }

        /// <summary>
        /// The period is also the queue's initial capacity, so a negative period throws from the
        /// Queue constructor.
        /// </summary>
        public BarSmoother(int period)
        {
            this.bars = new Queue<HistoryItemBar>(period);
            this.SmoothingPeriod = period;
        }

        /// <summary>
        /// Drops the oldest bar once the queue is full, so it holds at most the latest period bars.
        /// </summary>
        public virtual void AddBar(HistoryItemBar bar)
        {
            if (this.bars.Count == this.SmoothingPeriod)
                this.bars.Dequeue();
            this.bars.Enqueue(bar);
        }

        public abstract HistoryItemBar Smooth(HistoryItemBar bar);
    }

		internal sealed class ExponentialBarSmoother : BarSmoother
		{
			private HistoryItemBar currentBar;
			private HistoryItemBar previousBar;
			private bool isWarmingUp;

			public ExponentialBarSmoother(int period)
				: base(period)
			{
				this.isWarmingUp = true;
			}

			/// <summary>
			/// Bars are queued only during warm-up; each call moves the working bar into
			/// previousBar and starts a fresh one that has only the new bar's times.
			/// </summary>
			public override void AddBar(HistoryItemBar bar)
			{
				if (this.isWarmingUp)
					base.AddBar(bar);
				this.previousBar = this.currentBar;
				this.currentBar = new HistoryItemBar()
				{
					TicksLeft = bar.TicksLeft,
					TicksRight = bar.TicksRight
				};
			}

			public override HistoryItemBar Smooth(HistoryItemBar bar)
			{
				// Warm-up ends on the first call with a full queue: previousBar is seeded with the
				// per-price means and the queue is emptied.
				if (this.previousBar == null || this.isWarmingUp)
				{
					if (this.bars.Count < this.SmoothingPeriod)
						return (HistoryItemBar)null;
					this.previousBar = new HistoryItemBar()
					{
						TicksLeft = bar.TicksLeft,
						TicksRight = bar.TicksRight
					};
					this.previousBar.High = this.bars.Average<HistoryItemBar>(item => item.High);
					this.previousBar.Open = this.bars.Average<HistoryItemBar>(item => item.Open);
					this.previousBar.Close = this.bars.Average<HistoryItemBar>(item => item.Close);
					this.previousBar.Low = this.bars.Average<HistoryItemBar>(item => item.Low);
					this.isWarmingUp = false;
					this.bars.Clear();
				}
				// Weight k = 2 / (period + 1); with period 9, k = 0.2, so a previous close of 100
				// and a close of 110 give 102. The first result already applies this step to the
				// seed.
				double num = 2.0 / ((double)this.SmoothingPeriod + 1.0);
				this.currentBar.High = (bar.High - this.previousBar.High) * num + this.previousBar.High;
				this.currentBar.Open = (bar.Open - this.previousBar.Open) * num + this.previousBar.Open;
				this.currentBar.Close = (bar.Close - this.previousBar.Close) * num + this.previousBar.Close;
				this.currentBar.Low = (bar.Low - this.previousBar.Low) * num + this.previousBar.Low;
				// The returned object becomes previousBar on the next AddBar, which chains each
				// result to the one before.
				return this.currentBar;
			}
		}

		internal sealed class SimpleBarSmoother : BarSmoother
		{
			public SimpleBarSmoother(int period)
				: base(period)
			{
			}

			/// <summary>
			/// Only the passed bar's times are read; prices come from the queued bars, which number
			/// exactly period here, so closes 1, 2 and 3 with period 3 give 2.
			/// </summary>
			public override HistoryItemBar Smooth(HistoryItemBar bar)
			{
				if (this.bars.Count < this.SmoothingPeriod)
					return (HistoryItemBar)null;
				HistoryItemBar historyItemBar = new HistoryItemBar()
				{
					TicksLeft = bar.TicksLeft,
					TicksRight = bar.TicksRight
				};
				double num1 = 0.0;
				double num2 = 0.0;
				double num3 = 0.0;
				double num4 = 0.0;
				foreach (HistoryItemBar historyItemBar1 in (Queue<HistoryItemBar>)this.bars)
				{
					num1 += historyItemBar1.High;
					num2 += historyItemBar1.Open;
					num3 += historyItemBar1.Close;
					num4 += historyItemBar1.Low;
				}
				historyItemBar.High = num1 / (double)this.SmoothingPeriod;
				historyItemBar.Open = num2 / (double)this.SmoothingPeriod;
				historyItemBar.Close = num3 / (double)this.SmoothingPeriod;
				historyItemBar.Low = num4 / (double)this.SmoothingPeriod;
				return historyItemBar;
			}
		}

		internal sealed class SmoothedBarSmoother : BarSmoother
		{
			private HistoryItemBar resultBar;
			private HistoryItemBar previousBar;
			private HistoryItemBar currentBar;
			private bool isWarmingUp;

			public SmoothedBarSmoother(int period)
				: base(period)
			{
				this.isWarmingUp = true;
			}

			/// <summary>
			/// Each call also makes a new resultBar, so a bar already returned is not changed
			/// later; currentBar keeps the working values that become previousBar.
			/// </summary>
			public override void AddBar(HistoryItemBar bar)
			{
				if (this.isWarmingUp)
					base.AddBar(bar);
				this.previousBar = this.currentBar;
				this.currentBar = new HistoryItemBar();
				this.resultBar = new HistoryItemBar()
				{
					TicksLeft = bar.TicksLeft,
					TicksRight = bar.TicksRight
				};
			}

			public override HistoryItemBar Smooth(HistoryItemBar bar)
			{
				// On the first full queue the seed means are returned unchanged, with no smoothing
				// step applied.
				if (this.previousBar == null || this.isWarmingUp)
				{
					if (this.bars.Count < this.SmoothingPeriod)
						return (HistoryItemBar)null;
					this.previousBar = new HistoryItemBar();
					this.previousBar.High = this.bars.Average<HistoryItemBar>(item => item.High);
					this.previousBar.Open = this.bars.Average<HistoryItemBar>(item => item.Open);
					this.previousBar.Close = this.bars.Average<HistoryItemBar>(item => item.Close);
					this.previousBar.Low = this.bars.Average<HistoryItemBar>(item => item.Low);
					this.isWarmingUp = false;
					this.bars.Clear();
					this.CopyPrices(this.previousBar);
					this.currentBar.High = this.previousBar.High;
					this.currentBar.Open = this.previousBar.Open;
					this.currentBar.Close = this.previousBar.Close;
					this.currentBar.Low = this.previousBar.Low;
					return this.resultBar;
				}
				// Each price is (previous × (period − 1) + new) / period; with period 14, a
				// previous value of 100 and a new one of 114 give 101.
				this.currentBar.High = (this.previousBar.High * (double)(this.SmoothingPeriod - 1) + bar.High) / (double)this.SmoothingPeriod;
				this.currentBar.Open = (this.previousBar.Open * (double)(this.SmoothingPeriod - 1) + bar.Open) / (double)this.SmoothingPeriod;
				this.currentBar.Close = (this.previousBar.Close * (double)(this.SmoothingPeriod - 1) + bar.Close) / (double)this.SmoothingPeriod;
				this.currentBar.Low = (this.previousBar.Low * (double)(this.SmoothingPeriod - 1) + bar.Low) / (double)this.SmoothingPeriod;
				this.CopyPrices(this.currentBar);
				return this.resultBar;
			}

			private void CopyPrices(HistoryItemBar source)
			{
				this.resultBar.High = source.High;
				this.resultBar.Open = source.Open;
				this.resultBar.Close = source.Close;
				this.resultBar.Low = source.Low;
			}
		}
}
