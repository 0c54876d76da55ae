// The tier bases of src/_'s market-depth row colourings (PriceLevelMDColoringModeCumulative = by rows, ...Gradient = by
// cumulative size, ...GradientPoints = by price); absent from the repository, written from those three. The
// settings' keys are the hidden accessors GradientPoints uses (markers).
namespace Platform.Renderers.LadderView.Model
{
    using System.Drawing;

    /// <summary>One colour tier: text and back colours and its extent (rows, an int, or a size, a double: the colouring's ValueType).</summary>
    internal class Tier
    {
        public Color BackColor;
        public Color TextColor;
        public object Size;
    }

    internal static class PriceLevelMDColoringModeRepeatTypeExtensions
    {
        public static string GetDescription(this PriceLevelMDColoringModeRepeatType value) => TradingPlatform.BusinessLayer.Utils.EnumExtensions.GetDescription(value);
    }
}

namespace 냣
{
    using System;
    using System.Collections.Generic;
    using Platform.Renderers.LadderView.Model;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins;

    /// <summary>The base of the tier colourings (tiers that repeat or extend past the last).</summary>
    internal abstract class PriceLevelMDColoringModeRepeted
    {
    }

    /// <summary>
    /// Tiers per side whose extent is a value (<see cref="ValueType"/>: rows as int, size as double), edited with their
    /// colours in the colouring's settings.
    /// </summary>
    internal abstract class PriceLevelMDColoringModeValueBased : PriceLevelMDColoringModeRepeted, IThemeChanged
    {
        protected List<Tier> OfferTiers;

        protected List<Tier> BidTiers;

        protected PriceLevelMDColoringModeRepeatType RepeatType;

        /// <summary>Name of a tier's value setting (followed by the tier's number).</summary>
        protected abstract string ValueName { get; }

        protected abstract Type ValueType { get; }

        public IList<SettingItem> GetSettings(SettingItemRelation relation)
        {
            var options = new List<SelectItem>
            {
                new SelectItem(PriceLevelMDColoringModeRepeatType.Repeted.GetDescription(), 1),
                new SelectItem(PriceLevelMDColoringModeRepeatType.ExtendedLastTier.GetDescription(), 0),
            };
            var settings = new List<SettingItem>
            {
                new SettingItemSelectorLocalized(g.qf.냣넃(), new SelectItem(RepeatType.GetDescription(), (int)RepeatType), options, 0)
                { Text = loc._(g.qf.냣냔(), null, g.qf.낣낷()), SortIndex = 100, Relation = relation },
                TierGroup(g.qf.낣냡(), OfferTiers, relation, 110),
                TierGroup(g.qf.낣낗(), BidTiers, relation, 500),
            };
            return settings;
        }

        private SettingItem TierGroup(string name, List<Tier> tiers, SettingItemRelation relation, int sortIndex)
        {
            var separatorGroup = new SettingItemSeparatorGroup(name, 0);
            var group = new SettingItemGroup(name, new List<SettingItem>(), 0);
            for (int i = 0; i < tiers.Count; i++)
            {
                var idx = i + 1;
                var text = string.Format(g.qf.냣넋(), loc._(g.qf.냣냍(), null, g.qf.낣낷()), idx);
                group.AddItem(new SettingItemPairColor($"{g.qf.냣냳()}{idx}", new PairColor(tiers[i].TextColor, tiers[i].BackColor,
                    loc._(g.qf.냔(), null, g.qf.낣낷()), loc._(g.qf.냦(), null, g.qf.낣낷())), 0)
                { Text = text, SortIndex = sortIndex += 10, Relation = relation, SeparatorGroup = separatorGroup });
                SettingItem value = ValueType == typeof(int)
                    ? new SettingItemInteger($"{ValueName}{idx}", Convert.ToInt32(tiers[i].Size), 0) { Minimum = 1 }
                    : new SettingItemDouble($"{ValueName}{idx}", Convert.ToDouble(tiers[i].Size), 0) { Minimum = 0.00000001, DecimalPlaces = 8 };
                value.Text = loc._(ValueName, null, g.qf.낣낷());
                value.SortIndex = sortIndex += 10;
                value.Relation = relation;
                value.SeparatorGroup = separatorGroup;
                group.AddItem(value);
            }
            return group;
        }

        public virtual void ApplySettings(SettingsHolder settings)
        {
            if (settings.TryGetValue(g.qf.냣넃(), out var item))
                RepeatType = (PriceLevelMDColoringModeRepeatType)(int)((SelectItem)item.Value).Value;
            ApplyTiers(settings, g.qf.낣냡(), OfferTiers);
            ApplyTiers(settings, g.qf.낣낗(), BidTiers);
        }

        private void ApplyTiers(SettingsHolder settings, string name, List<Tier> tiers)
        {
            if (!settings.TryGetValue(name, out var item) || item is not SettingItemGroup group)
                return;
            var holder = new SettingsHolder((IList<SettingItem>)group.Value);
            for (int i = 0; i < tiers.Count; i++)
            {
                var idx = i + 1;
                if (holder.TryGetValue($"{g.qf.냣냳()}{idx}", out item))
                {
                    var pair = (PairColor)item.Value;
                    tiers[i].TextColor = pair.Color1;
                    tiers[i].BackColor = pair.Color2;
                }
                if (holder.TryGetValue($"{ValueName}{idx}", out item))
                    tiers[i].Size = Convert.ChangeType(item.Value, ValueType);
            }
        }

        /// <summary>The tiers keep their own palettes (set by the colouring and its settings).</summary>
        public virtual void OnThemeChanged()
        {
        }
    }
}
