/*
 * Colours ladder rows in repeating runs: each tier covers a whole number of consecutive rows given
 * by its int-cast Size, and the tier list cycles per side. Prepare finds which tier, and which row
 * inside it, a starting row index falls on, and stores that position in per-side fields. Each
 * later GetColors call for a side returns one row's colours and moves that side's position on by
 * one row, so the calls must follow Prepare in row order. The per-side cycle lengths are summed on
 * construction and again after settings are applied.
 */
namespace 넎
{
	using Platform.Renderers.LadderView.Model;
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Runtime.Serialization;
	using TradingPlatform.BusinessLayer;

	[DataContract]
	internal class PriceLevelMDColoringModeCumulative : 냣.PriceLevelMDColoringModeValueBased
	{
		protected override string ValueName => g.qf.넄냒();

		protected override Type ValueType => typeof(int);

		/// <summary>
		/// Per-side position: the tier index in use, how many of its rows have been handed out
		/// (…TierSize) and that tier's row count (…TierSizeNow).
		/// </summary>
		private int offerTier;

		private int bidTier;

		private int offerTierSizeNow;

		private int offerTierSize;

		private int bidTierSizeNow;

		private int bidTierSize;

		/// <summary>
		/// Length of one full colour cycle per side, the sum of the int-cast tier sizes.
		/// </summary>
		protected int offerTotalTiersSize;

		protected int bidTotalTiersSize;

		public PriceLevelMDColoringModeCumulative()
		{
			// Defaults are five one-row tiers per side that share one text colour and have
			// backgrounds getting darker from tier to tier, so both totals start at 5.
			this.OfferTiers = new List<Tier>
			{
				new Tier
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				}
			};

			this.BidTiers = new List<Tier>
			{
				new Tier
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				}
			};

			// Totals must be ready before the first Prepare, which divides by them.
			this.CalculateTotalTiersSize();
		}

		/// <summary>
		/// Only key, the row index that the next GetColors call colours, is used; the item arrays
		/// are not read. Resetting first keeps values left by an earlier pass out of the result.
		/// </summary>
		internal void Prepare(Level2Item[] level2Items1, Level2Item[] level2Items2, int key)
		{
			this.offerTier = -1;
			this.bidTier = -1;
			this.offerTierSizeNow = 0;
			this.offerTierSize = 0;
			this.bidTierSizeNow = 0;
			this.bidTierSize = 0;
			this.Prepare(MDOrderSide.Offer, key, ref this.offerTier, ref this.offerTierSize, ref this.offerTierSizeNow, this.offerTotalTiersSize, this.OfferTiers);
			this.Prepare(MDOrderSide.Bid, key, ref this.bidTier, ref this.bidTierSize, ref this.bidTierSizeNow, this.bidTotalTiersSize, this.BidTiers);
		}

		private void Prepare(MDOrderSide side, int key, ref int tier, ref int tierSize, ref int tierSizeNow, int totalTiersSize, List<Tier> tierList)
		{
			// With ExtendedLastTier, rows past one full cycle keep the last colour: tier becomes
			// totalTiersSize - 1 with both counters at 0, so the next GetColors sees 0 == 0, steps
			// past the end and clamps (defaults: 4, then 5, clamped to 4).
			if (this.RepeatType == PriceLevelMDColoringModeRepeatType.ExtendedLastTier && key >= totalTiersSize)
			{
				tier = totalTiersSize - 1;
				return;
			}

			// Otherwise the cycle repeats; totalTiersSize must be positive or the modulo throws
			// DivideByZeroException.
			var key_mod = key % totalTiersSize;
			var tiersCommulativeKeyPos = 0;

			// E.g. sizes 2, 3, 1 and key 9 give key_mod 3, which passes tier 0 (rows 0-1) and
			// lands in tier 1 at offset 1, so tier = 1, tierSize = 1, tierSizeNow = 3.
			for (int i = 0; i < tierList.Count; i++)
			{
				var currentTierSize = (int)tierList[i].Size;

				if (key_mod < tiersCommulativeKeyPos + currentTierSize)
				{
					var key_mod_tier = key_mod - tiersCommulativeKeyPos;

					tier = i;
					tierSize = key_mod_tier;
					tierSizeNow = currentTierSize;
					return;
				}

				tiersCommulativeKeyPos += currentTierSize;
			}
		}

		/// <summary>
		/// Returns (text colour, background) for the next row and moves only that side's position;
		/// any side other than Offer uses the bid state.
		/// </summary>
		public (Color colorBd, Color colorFr) GetColors(MDOrderSide side)
		{
			if (side == MDOrderSide.Offer)
				return GetColors(ref offerTier, ref offerTierSize, ref offerTierSizeNow, this.OfferTiers);
			else
				return GetColors(ref bidTier, ref bidTierSize, ref bidTierSizeNow, this.BidTiers);
		}

		private (Color colorBd, Color colorFr) GetColors(ref int tier, ref int tierSize, ref int tierSizeNow, List<Tier> tierList)
		{
			// Current tier used up, so move to the next and restart its count; after the example
			// above, offset 1 of 3 yields tier 1 twice more before moving on.
			if (tierSize == tierSizeNow)
			{
				tier = tier + 1;
				tierSize = 0;
			}

			// Past the last tier, ExtendedLastTier stays on it and any other repeat type wraps to
			// the first.
			if (tier > tierList.Count - 1)
			{
				if (this.RepeatType == PriceLevelMDColoringModeRepeatType.ExtendedLastTier)
					tier = tierList.Count - 1;
				else
					tier = 0;
			}

			var _tier = tierList[tier];
			// Size is re-read from the tier actually chosen, since the index may have moved or
			// wrapped, and then this row is counted as used.
			tierSizeNow = (int)_tier.Size;
			var _colorBd = _tier.TextColor;
			var _colorFr = _tier.BackColor;
			tierSize = tierSize + 1;

			return (_colorBd, _colorFr);
		}

		public override void ApplySettings(SettingsHolder settings)
		{
			base.ApplySettings(settings);
			// Recomputed after the base class applies settings, so Prepare uses totals matching
			// the current tier lists.
			this.CalculateTotalTiersSize();
		}

		private void CalculateTotalTiersSize()
		{
			this.offerTotalTiersSize = 0;

			for (int i = 0; i < this.OfferTiers.Count; i++)
			{
				this.offerTotalTiersSize += (int)this.OfferTiers[i].Size;
			}

			this.bidTotalTiersSize = 0;

			for (int i = 0; i < this.BidTiers.Count; i++)
			{
				this.bidTotalTiersSize += (int)this.BidTiers[i].Size;
			}
		}
	}
}
