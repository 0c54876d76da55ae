/*
 * Keeps two flags, an always-calculate setting and whether clients are active, and treats their OR
 * as permission to calculate. Each flag setter reads CanCalculate before storing a changed value
 * and passes that earlier result to the abstract OnCanCalculateChanged, so a subclass can tell a
 * real transition from a no-op. The constructor turns the always flag on, which runs the subclass
 * callback during base construction, before the subclass constructor assigns its fields.
 */
namespace 너
{
    using System;
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;

    /// <summary>
    /// Base class for components that use a reference to a symbol
    /// </summary>
    internal abstract class LiquidityCalculatorBase : ICurrentSymbol, ICustomizable, IDisposable
    {
        private bool isAlwaysCalculated;
        private bool hasActiveClients;

        private bool IsAlwaysCalculated
        {
            get => isAlwaysCalculated;
            set
            {
                // This is read before the assignment. With active clients true, turning this flag
                // off leaves CanCalculate true, so the subclass sees no change.
                bool previousCanCalculate = CanCalculate;
                if (isAlwaysCalculated != value)
                {
                    isAlwaysCalculated = value;
                    OnCanCalculateChanged(previousCanCalculate);
                }
            }
        }

        public bool HasActiveClients
        {
            get => hasActiveClients;
            set
            {
                bool previousCanCalculate = CanCalculate;
                if (hasActiveClients != value)
                {
                    hasActiveClients = value;
                    OnCanCalculateChanged(previousCanCalculate);
                }
            }
        }

        protected bool CanCalculate => IsAlwaysCalculated || HasActiveClients;

        public abstract Symbol CurrentSymbol { get; set; }

        public LiquidityCalculatorBase()
        {
            IsAlwaysCalculated = true;
        }

        protected abstract void OnCanCalculateChanged(bool previousCanCalculate);

        public abstract void Dispose();

        /// <summary>
        /// The getter builds a fresh list on every call. The always flag is its only item, and
        /// changing it requires confirmation.
        /// </summary>
        public virtual IList<SettingItem> Settings
        {
            get
            {
                return new List<SettingItem>
                {
                    new SettingItemBoolean(g.qf.낞(), IsAlwaysCalculated, 0)
                    {
                        Text = loc._(g.qf.낮(), null, g.qf.낒낿()),
                        ValueChangingBehavior = SettingItemValueChangingBehavior.WithConfirmation
                    }
                };
            }
            set
            {
                var holder = new SettingsHolder(value);
                // Without this key, the flag keeps its current value.
                if (holder.TryGetValue(g.qf.낞(), out SettingItem item))
                {
                    IsAlwaysCalculated = (bool)item.Value;
                }
            }
        }
    }
}
