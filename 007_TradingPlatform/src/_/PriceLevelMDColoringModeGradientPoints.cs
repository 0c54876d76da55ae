/*
 * Colours ladder rows by price: walking each side's rows in order, a new tier starts whenever a
 * row's price differs from the row before, so adjacent rows with one price share colours. Prepare
 * fills per-side caches keyed by row position, which GetColors then reads. GetSettings exposes the
 * repeat type and each tier's text and background colours as setting items, and ApplySettings
 * reads the same keys back into RepeatType and the tier lists. OnThemeChanged rebuilds the first
 * five tiers of each side from the selected theme's accent and primary text colours.
 */
namespace 냣
{
	using Platform.Renderers.LadderView.Model;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Runtime.Serialization;
	using TradingPlatform.BusinessLayer;
	using TradingPlatform.PresentationLayer.Plugins;

	[DataContract]
	internal class PriceLevelMDColoringModeGradientPoints : PriceLevelMDColoringModeRepeted, IThemeChanged
	{
		/// <summary>
		/// Tier colours are changed in place by ApplySettings and OnThemeChanged.
		/// </summary>
		protected List<Tier> OfferTiers;

		protected List<Tier> BidTiers;

		private readonly Dictionary<int, (Color colorBd, Color colorFr)> offerColorCache;
		private readonly Dictionary<int, (Color colorBd, Color colorFr)> bidColorCache;

		/// <summary>
		/// Chooses what happens past the last tier.
		/// </summary>
		protected PriceLevelMDColoringModeRepeatType RepeatType;

		public PriceLevelMDColoringModeGradientPoints()
		{
			this.RepeatType = PriceLevelMDColoringModeRepeatType.ExtendedLastTier;
			this.offerColorCache = new Dictionary<int, (Color colorBd, Color colorFr)>();
			this.bidColorCache = new Dictionary<int, (Color colorBd, Color colorFr)>();

			// Five tiers per side, matching the five indices that OnThemeChanged writes.
			this.OfferTiers = new List<Tier>()
			{
				new Tier()
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				}
			};

			this.BidTiers = new List<Tier>()
			{
				new Tier()
				{
					BackColor   = Color.FromArgb(101, 41, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(87, 35, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(70, 28, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(50, 20, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				},
				new Tier()
				{
					BackColor   = Color.FromArgb(32, 13, 0),
					TextColor = Color.FromArgb(186, 199, 215),
					Size = 1,
				}
			};
		}

		/// <summary>
		/// Clears and rebuilds both caches, from level2Items1 for offers and level2Items2 for bids;
		/// key is not used.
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
			// Starts at NaN, so the first row always differs and advances tier to 0.
			double key = double.NaN;

			for (int i = 0; i < level2Items.Length; i++)
			{
				var level2Item = level2Items[i];

				var price = level2Item.Price;

				// E.g. prices 10, 10, 11, 12, 12 give tiers 0, 0, 1, 2, 2; a NaN price never
				// equals the previous key, so such a row always opens a new tier.
				if (price != key)
				{
					tier = tier + 1;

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

				key = price;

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

		/// <summary>
		/// Builds one repeat-type selector, then one colour pair per tier, with offer tiers in one
		/// group and bid tiers in another.
		/// </summary>
		public IList<SettingItem> GetSettings(SettingItemRelation relation)
		{
			var settings = new List<SettingItem>();

			// The selector gets 100 and each tier item takes the next step of 10, so with five
			// tiers per side offers get 110-150 and bids 160-200.
			var sortIndex = 100;

			// ApplySettings casts the chosen value straight back to the enum, so these integers
			// must equal the enum members' numeric values.
			var options = new List<SelectItem>()
			{
				new SelectItem(PriceLevelMDColoringModeRepeatType.Repeted.GetDescription(), 1),
				new SelectItem(PriceLevelMDColoringModeRepeatType.ExtendedLastTier.GetDescription(), 0),
			};

			settings.Add(new SettingItemSelectorLocalized(g.qf.냣넃(), new SelectItem(this.RepeatType.GetDescription(), (int)this.RepeatType), options, 0)
			{
				Text = loc._(g.qf.냣냔(), null, g.qf.낣낷()),
				SortIndex = sortIndex,
				Relation = relation,

			});

			var separatorGroup = new SettingItemSeparatorGroup(g.qf.낣냡(), 0);

			var settingsGroup = new SettingItemGroup(g.qf.낣냡(), new List<SettingItem>(), 0);

			for (int i = 0; i < this.OfferTiers.Count; i++)
			{
				var idx = i + 1;
				// Item names are the same prefix plus a 1-based index in both groups; PairColor
				// holds the text colour first and the background second, the order in which
				// ApplySettings reads them.
				var item = new SettingItemPairColor($"{g.qf.냣냳()}{idx}", new PairColor(this.OfferTiers[i].TextColor, this.OfferTiers[i].BackColor
					, loc._(g.qf.냔(), null, g.qf.낣낷()), loc._(g.qf.냦(), null, g.qf.낣낷())), 0)
				{
					Text = string.Format(g.qf.냣넋(), loc._(g.qf.냣냍(), null, g.qf.낣낷()), idx),
					SortIndex = sortIndex += 10,
					Relation = relation,
					SeparatorGroup = separatorGroup
				};

				settingsGroup.AddItem(item);
			}

			settings.Add(settingsGroup);

			separatorGroup = new SettingItemSeparatorGroup(g.qf.낣낗(), 0);

			settingsGroup = new SettingItemGroup(g.qf.낣낗(), new List<SettingItem>(), 0);

			for (int i = 0; i < BidTiers.Count; i++)
			{
				var idx = i + 1;
				var item = new SettingItemPairColor($"{g.qf.냣냳()}{idx}", new PairColor(this.BidTiers[i].TextColor, this.BidTiers[i].BackColor
					, loc._(g.qf.냔(), null, g.qf.낣낷()), loc._(g.qf.냦(), null, g.qf.낣낷())), 0)
				{
					Text = string.Format(g.qf.냣넋(), loc._(g.qf.냣냍(), null, g.qf.낣낷()), idx),
					SortIndex = sortIndex += 10,
					Relation = relation,
					SeparatorGroup = separatorGroup
				};

				settingsGroup.AddItem(item);
			}

			settings.Add(settingsGroup);
			return settings;
		}

		/// <summary>
		/// Every part is optional: a missing key leaves the current value, and a group entry that
		/// is not a SettingItemGroup is ignored. Only colours are read, so tier sizes and the tier
		/// count stay as they are.
		/// </summary>
		public virtual void ApplySettings(SettingsHolder settings)
		{
			if(settings.TryGetValue(g.qf.냣넃(), out var settingItem))
			{
				this.RepeatType = (PriceLevelMDColoringModeRepeatType)(int)((SelectItem)settingItem.Value).Value;
			}

			if (settings.TryGetValue(g.qf.낣냡(), out settingItem))
			{
				if (settingItem is SettingItemGroup group)
				{
					// Item names repeat across sides, so each group is searched through its own
					// holder.
					var settingsHolder = new SettingsHolder((IList<SettingItem>)group.Value);

					for (int i = 0; i < OfferTiers.Count; i++)
					{
						var idx = i + 1;
						var _key = $"{g.qf.냣냳()}{idx}";
						if (settingsHolder.TryGetValue(_key, out settingItem))
						{
							var pairColor = (PairColor)settingItem.Value;
							OfferTiers[i].TextColor = pairColor.Color1;
							OfferTiers[i].BackColor = pairColor.Color2;
						}
					}
				}
			}

			if (settings.TryGetValue(g.qf.낣낗(), out settingItem))
			{
				if (settingItem is SettingItemGroup group)
				{
					// Same lookup as for offers, applied to the bid group and BidTiers.
					var settingsHolder = new SettingsHolder((IList<SettingItem>)group.Value);

					for (int i = 0; i < BidTiers.Count; i++)
					{
						var idx = i + 1;
						var _key = $"{g.qf.냣냳()}{idx}";
						if (settingsHolder.TryGetValue(_key, out settingItem))
						{
							var pairColor = (PairColor)settingItem.Value;
							BidTiers[i].TextColor = pairColor.Color1;
							BidTiers[i].BackColor = pairColor.Color2;
						}
					}
				}
			}
		}

		/// <summary>
		/// Writes indices 0-4 directly, so each side needs at least five tiers or an
		/// ArgumentOutOfRangeException is thrown.
		/// </summary>
		public void OnThemeChanged()
		{
			// Backgrounds use the accent colour with alpha falling 255, 200, 150, 100, 50 from the
			// first tier to the fifth; text uses the primary text colour.
			OfferTiers[0].BackColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.AccentColor);
			OfferTiers[0].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			OfferTiers[1].BackColor = Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.AccentColor);
			OfferTiers[1].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			OfferTiers[2].BackColor = Color.FromArgb(150, Application.Instance.Themes.SelectedTheme.AccentColor);
			OfferTiers[2].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			OfferTiers[3].BackColor = Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.AccentColor);
			OfferTiers[3].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			OfferTiers[4].BackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.AccentColor);
			OfferTiers[4].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;

			// Bid tiers get the same values as offer tiers.
			BidTiers[0].BackColor = Color.FromArgb(255, Application.Instance.Themes.SelectedTheme.AccentColor);
			BidTiers[0].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			BidTiers[1].BackColor = Color.FromArgb(200, Application.Instance.Themes.SelectedTheme.AccentColor);
			BidTiers[1].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			BidTiers[2].BackColor = Color.FromArgb(150, Application.Instance.Themes.SelectedTheme.AccentColor);
			BidTiers[2].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			BidTiers[3].BackColor = Color.FromArgb(100, Application.Instance.Themes.SelectedTheme.AccentColor);
			BidTiers[3].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
			BidTiers[4].BackColor = Color.FromArgb(50, Application.Instance.Themes.SelectedTheme.AccentColor);
			BidTiers[4].TextColor = Application.Instance.Themes.SelectedTheme.PrimaryTextColor;
		}
	}
}
