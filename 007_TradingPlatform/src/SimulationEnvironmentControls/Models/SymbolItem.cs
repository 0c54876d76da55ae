/*
 * Describes one simulated symbol's trading terms: netting mode, whether margin trading is on,
 * margin, fee settings and an optional custom session container, all exposed as editable settings.
 * The Settings getter builds a fresh settings list from the current state each time it is read.
 * The Settings setter reads an edited list back, matching each item by the same g.납 name key used
 * to build it. Setting Symbol raises SymbolChanged, while the NettingType getter also depends on
 * MarginalTrading.
 */
using EmulatorBasedHelper;
using System;
using System.Collections.Generic;
using System.Linq;
using TradingPlatform.BusinessLayer;
using g = smart.SimulationEnvironmentMessages.lang;

namespace SimulationEnvironmentControls.Models
{
    /// <summary>
    /// Persistence and editing both go through Settings, so a new field must be added to the getter
    /// and the setter under a shared name key.
    /// </summary>
    public class SymbolItem : ICustomizable
    {
        private Symbol symbol;
        private NettingType nettingType;
        private bool marginalTrading;
        private double margin;

        /// <summary>
        /// Given a fresh GUID string by the constructor, and replaced only when a settings list
        /// supplies a string under the matching name.
        /// </summary>
        public string UniqueId { get; private set; }

        public Symbol Symbol
        {
            get { return symbol; }
            // The equality check means assigning the same Symbol again raises no SymbolChanged.
            set
            {
                if (symbol == value)
                    return;

                symbol = value;

                SymbolChanged?.Invoke();
            }
        }

        public NettingType NettingType
        {
            // The stored value is masked while margin trading is off: with nettingType Account and
            // MarginalTrading false, this returns No.
            get => MarginalTrading ? nettingType : NettingType.No;
            set => nettingType = value;
        }

        public bool MarginalTrading
        {
            get => marginalTrading;
            set => marginalTrading = value;
        }

        /// <summary>
        /// Created once in the constructor and then edited in place by the Settings setter, never
        /// replaced.
        /// </summary>
        public FeeCalculationSettings Fee { get; private set; }

        public ISessionsContainer CustomSessionContainer { get; private set; }

        public double Margin
        {
            get => margin;
            set => margin = value;
        }

        public event Action SymbolChanged;

        #region ICustomizable

        /// <summary>
        /// A new list is returned on every read, and the session choices are re-queried from
        /// Core.Instance.CustomSessions each time.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // Each option stores its enum as a boxed int, which the setter casts back through
                // int.
                SelectItem[] nettingSelectItems = new SelectItem[]
                {
                    new SelectItem(loc._(g.납[0]), (int)NettingType.Position_Immediate),
                    new SelectItem(loc._(g.납[1]), (int)NettingType.Position),
                    new SelectItem(loc._(g.납[2]), (int)NettingType.Account_Immediate),
                    new SelectItem(loc._(g.납[3]), (int)NettingType.Account),
                    new SelectItem(loc._(g.납[4]), (int)NettingType.No)
                };

                SelectItem[] feeMeasurementSelectItems = new SelectItem[]
                {
                    new SelectItem(loc._(g.납[5]), (int)FeeMeasurement.Percents),
                    new SelectItem(loc._(g.납[6]), (int)FeeMeasurement.Monetarily),
                    new SelectItem(loc._(g.납[7]), (int)FeeMeasurement.Points),
                    new SelectItem(loc._(g.납[8]), (int)FeeMeasurement.UnitsPerTransaction)
                };

                // Ties the fee value and accrual items to the fee measurement selector and to the
                // last three measurement options, leaving out the first.
                var showFeeOptionRelation = new SettingItemRelationVisibility(g.납[9], feeMeasurementSelectItems[1], feeMeasurementSelectItems[2], feeMeasurementSelectItems[3]);

                SelectItem[] accrualTypeSelectItems = new SelectItem[]
                {
                    new SelectItem(loc._(g.납[10]), (int)FeeAccrualType.Trade),
                    new SelectItem(loc._(g.납[11]), (int)FeeAccrualType.Day)
                };

                // The first option carries a null value and stands for no custom session
                // container.
                List<SelectItem> sessionOptions = new()
                {
                    new SelectItem(g.납[12], null)
                };
                sessionOptions.AddRange(Core.Instance.CustomSessions.Select(a => new SelectItem(a.Name, a)));

                var separatorI = new SettingItemSeparatorGroup(loc._(g.납[13]), 50);

                // The id and symbol items are hidden but still round-trip through the setter. The
                // netting selector is preselected from the raw nettingType field, so it shows
                // Account even when the NettingType property reports No. If the current container
                // is not among the listed sessions, the session selector falls back to the null
                // option.
                return new List<SettingItem>
                {
                    new SettingItemString(g.납[14], UniqueId, 0)
                    {
                        VisibilityMode = VisibilityMode.Hide
                    },
                    new SettingItemSymbol(g.납[15], Symbol, 0)
                    {
                        VisibilityMode = VisibilityMode.Hide,
                    },
                    new SettingItemSelectorLocalized(g.납[16], nettingSelectItems.FirstOrDefault(NettingComparer), new List<SelectItem>(nettingSelectItems), 0)
                    {
                        SortIndex = 30,
                        Text = loc._(g.납[17]),
                    },
                    new SettingItemSelectorLocalized(g.납[9], feeMeasurementSelectItems.FirstOrDefault(FeeComparer), new List<SelectItem>(feeMeasurementSelectItems), 0)
                    {
                        Text = loc._(g.납[18]),
                        SortIndex = 40,
                        SeparatorGroup = separatorI
                    },
                    new SettingItemDouble(g.납[19], Fee.FeeValue, 0)
                    {
                        Text = loc._(g.납[20]),
                        Increment = 1E-8,
                        Minimum = 0,
                        SortIndex = 50,
                        DecimalPlaces = 8,
                        SeparatorGroup = separatorI,
                        Relation = showFeeOptionRelation
                    },
                    new SettingItemSelectorLocalized(g.납[21], accrualTypeSelectItems.FirstOrDefault(FeeAccrualsComparer), new List<SelectItem>(accrualTypeSelectItems), 0)
                    {
                        Text = loc._(g.납[22]),
                        SortIndex = 60,
                        SeparatorGroup = separatorI,
                        Relation = showFeeOptionRelation,
                    },
                    new SettingItemSelectorLocalized(g.납[23],
                        sessionOptions.FirstOrDefault(CustomSessionContainerComparer) ?? sessionOptions.First(),
                        sessionOptions,
                         110)
                    {
                        Text = loc._(g.납[24]),
                        SortIndex = 70,
                        SeparatorGroup = new SettingItemSeparatorGroup(g.납[25], 2000)
                    }
                };
            }
            // Each item is optional, and a missing name leaves that part of the state unchanged.
            set
            {
                if (value.GetItemByName(g.납[14]) is SettingItemString nettingGUID)
                    UniqueId = nettingGUID.Value as string ?? UniqueId;

                // Writes the backing field directly, so restoring a symbol here does not raise
                // SymbolChanged.
                if (value.GetItemByName(g.납[15]) is SettingItemSymbol symbolItem)
                    symbol = symbolItem.Value as Symbol;

                if (value.GetItemByName(g.납[16]) is SettingItemSelectorLocalized nettingType)
                {
                    // Unboxes the selected option's int, then converts it to the enum.
                    NettingType newNettingType = (NettingType)(int)((SelectItem)nettingType.Value).Value;

                    // Choosing No turns margin trading off, and any other netting mode turns it
                    // on. The chosen mode is stored in both cases.
                    if (newNettingType == NettingType.No)
                    {
                        NettingType = newNettingType;
                        MarginalTrading = false;

                    }
                    else
                    {
                        NettingType = newNettingType;
                        MarginalTrading = true;
                    }
                }

                // Fee values are copied into the existing Fee instance rather than a new one.
                if (value.GetItemByName(g.납[19]) is SettingItemDouble fee)
                    Fee.FeeValue = (double)fee.Value;

                if (value.GetItemByName(g.납[9]) is SettingItemSelectorLocalized feeMeasurement)
                    Fee.Measurement = (FeeMeasurement)(int)((SelectItem)feeMeasurement.Value).Value;

                if (value.GetItemByName(g.납[21]) is SettingItemSelectorLocalized feeAccrualType)
                    Fee.AccrualType = (FeeAccrualType)(int)((SelectItem)feeAccrualType.Value).Value;

                // Selecting the first option yields a null container.
                if (value.GetItemByName(g.납[23]) is SettingItemSelectorLocalized sessionItem)
                    CustomSessionContainer = sessionItem.GetValue<ISessionsContainer>();
            }
        }

        #endregion ICustomizable

        #region Ctor

        public SymbolItem()
        {
            // Defaults are a new id and Account netting with margin trading on, so NettingType
            // reports Account.
            UniqueId = Guid.NewGuid().ToString();
            NettingType = NettingType.Account;
            MarginalTrading = true;
            Fee = new FeeCalculationSettings();
        }

        #endregion Ctor

        #region HelperMethods
        /// <summary>
        /// Compares against the field rather than the property, so the stored mode is matched even
        /// when margin trading is off.
        /// </summary>
        private bool NettingComparer(SelectItem a)
        {
            return (NettingType)a.Value == nettingType;
        }

        private bool FeeComparer(SelectItem a)
        {
            return (FeeMeasurement)a.Value == Fee.Measurement;
        }

        private bool FeeAccrualsComparer(SelectItem a)
        {
            return (FeeAccrualType)a.Value == Fee.AccrualType;
        }
        /// <summary>
        /// Reference comparison: a null container matches the first, null-valued option.
        /// </summary>
        private bool CustomSessionContainerComparer(SelectItem a)
        {
            return (object)a.Value == CustomSessionContainer;
        }
        #endregion
    }
}
