/*
 * Colours ladder rows by their sizes: walking each side's rows in order, a tier covers rows until
 * their sizes fill its Size width, then the next tier starts. Prepare fills a per-side cache of
 * colours keyed by row position, and GetColors only reads that cache, so Prepare must run first on
 * the same rows.
 */
namespace 넎
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Runtime.Serialization;
	using Platform.Renderers.LadderView.Model;
	using TradingPlatform.BusinessLayer;

	[DataContract]
	internal class PriceLevelMDColoringModeGradient : 냣.PriceLevelMDColoringModeValueBased
	{
		/// <summary>
		/// Row index to (text colour, background), rebuilt by every Prepare.
		/// </summary>
		private readonly Dictionary<int, (Color colorBd, Color colorFr)> offerColorCache; 
		private readonly Dictionary<int, (Color colorBd, Color colorFr)> bidColorCache; 

		protected override string ValueName => g.qf.넄넇();

		protected override Type ValueType => typeof(double);

		public PriceLevelMDColoringModeGradient()
		{
			this.offerColorCache = new Dictionary<int, (Color colorBd, Color colorFr)>();
			this.bidColorCache = new Dictionary<int, (Color colorBd, Color colorFr)>();

			this.OfferTiers = new List<Tier>()
			{
				new Tier()
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				}
			};

			this.BidTiers = new List<Tier>()
			{

				new Tier()
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1d
				}
			};

		}

		/// <summary>
		/// key is not used; rows of level2Items1 get offer colours and rows of level2Items2 bid
		/// colours. Empty arrays leave the caches empty.
		/// </summary>
		internal void Prepare(Level2Item[] level2Items1, Level2Item[] level2Items2, int key)
		{
			this.offerColorCache.Clear();
			this.bidColorCache.Clear();

			this.Prepare(level2Items1, OfferTiers, offerColorCache);
			this.Prepare(level2Items2, BidTiers, bidColorCache);
		}

		private void Prepare(Level2Item[] level2Items, List<Tier> tierList, Dictionary<int, (Color colorBd, Color colorFr)> cache)
		{
			var tier = -1;
			var gradientSizeCommulative = 0d;
			var gradientSize = 0d;

			// A tier starts when a row's midpoint reaches the band width; gradientSize starts at
			// 0, so the first row opens tier 0. E.g. widths 1 and row sizes 0.4, 0.4, 0.4, 2 give
			// midpoints 0.2, 0.6, 1.0 and then 1.4 after the reset to 0.4, so tiers 0, 0, 1, 2.
			for (int i = 0; i < level2Items.Length; i++)
			{
				var totalGradientWidth = level2Items[i].Size;
				var currentCommulativeGradientSizePosition = gradientSizeCommulative + totalGradientWidth / 2;
				gradientSizeCommulative += totalGradientWidth;

				if (currentCommulativeGradientSizePosition >= gradientSize)
				{
					tier = tier + 1;
					// The new band starts at the level that opened the tier, so its width counts
					// toward the new band's width.
					gradientSizeCommulative = totalGradientWidth;

					// Beyond the last tier, Repeted wraps to the first and any other repeat type
					// stays on the last.
					if (tier > tierList.Count - 1)
					{
						if (this.RepeatType == PriceLevelMDColoringModeRepeatType.Repeted)
							tier = 0;
						else
							tier = tierList.Count - 1;

					}
				}

				// Width that the following rows' midpoints are compared against.
				gradientSize = (double)tierList[tier].Size;

				cache[i] = (tierList[tier].TextColor, tierList[tier].BackColor);
			}
		}

		/// <summary>
		/// Lookup by row index; a key that the last Prepare did not fill throws
		/// KeyNotFoundException.
		/// </summary>
		public (Color colorBd, Color colorFr) GetColors(MDOrderSide side, int key)
		{
			if (side == MDOrderSide.Offer)
				return offerColorCache[key];
			else
				return bidColorCache[key];
		}
	}
}
