/*
 * Holds the shared state of a price-ladder model: the chosen symbol and account, the mouse and
 * keyboard trading flags, the number of visible tick rows, an optional custom tick size, the
 * current quote values and the list of row items. Setting Symbol re-queries the rules manager for
 * implied book support before raising IsSymbolChanged. Setting Height recomputes
 * TickOnScalperCount and may call ResetScale. Several setters raise a change event after storing
 * the value, so views can react. Settings round-trips the trading flags and custom tick size
 * through SettingItem lists, while the empty virtual hooks are left for derived models to fill.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;
using TradingPlatform.PresentationLayer.Renderers.Scalper.Model;

namespace TradingPlatform.PresentationLayer.Renderers.LadderView.Model
{
    public partial class Level2ModelBase: ICustomizable, IDisposable
    {
        /// <summary>
        /// Serves both as the key of the custom-tick checkbox and as the target of the visibility
        /// relation that shows or hides the tick size field.
        /// </summary>
        protected const string USE_CUSTOM_TICK_SIZE_SI = "UseCustomTickSize";
        private Symbol symbol;
        private Account account;
        public ScrollMode ScrollMode;
        public ConcurrentQueue<double> animationQueue;


        public virtual Symbol Symbol
        {
            get => symbol;
            set
            {
                symbol = value;
                // Recomputed on every assignment, including null. The && short-circuits, so a null
                // symbol gives false without calling IsAllowed. The flag is updated before
                // IsSymbolChanged fires, so handlers see the new value.
                this.SupportImpliedBook = symbol != null && Core.Instance.RulesManager.IsAllowed(TradingOperation.CurrentSymbol_ChangeImpliedBookType, Symbol).Status == TradingOperationStatus.Allowed;
                IsSymbolChanged?.Invoke(value);
            }
        }

        public virtual Account Account
        {
            get
            {
                return this.account;
            }
            set
            {
                this.account = value;
            }
        }

        public bool IsTradingAllowed
        {
            get
            {
                // Both a symbol and an account are required. Crypto symbols skip the rules check.
                // Otherwise only DeniedForever blocks, so any other denial status still reports
                // true.
                if (Symbol == null)
                    return false;
                if (Account == null)
                    return false;
                if (Symbol.SymbolType == SymbolType.Crypto)
                    return true;
                return Core.Instance.RulesManager.IsAllowed(TradingOperation.Trading_SendOrders, Account, Symbol).Status != TradingOperationStatus.DeniedForever;
            }
        }

        public bool IsMouseTradingLocked
        {
            get
            {
                return this.isMouseTradingLocked;
            }
            set
            {
                this.isMouseTradingLocked = value;
                // Raised on every assignment, even when the value does not change.
                IsMouseTradingLockedChanged?.Invoke();
            }
        }

        bool isMouseTradingLocked = false;

        public event Action IsMouseTradingLockedChanged;

        bool isKeyBoardTradingActive = false;

        public bool IsKeyBoardTradingActive
        {
            get
            {
                return this.isKeyBoardTradingActive;
            }
            set
            {
                this.isKeyBoardTradingActive = value;
                // The handler is copied to a local before the null check, so an unsubscribe
                // between the check and the call cannot cause a null invocation.
                Action handler = this.IsKeyBoardTradingActiveChanged;
                if (handler == null)
                    return;
                handler();
            }
        }

        public event Action IsKeyBoardTradingActiveChanged;

        /// <summary>
        /// A public delegate field rather than an event, so outside code can replace or invoke it
        /// directly.
        /// </summary>
        public Action<Symbol> IsSymbolChanged;
        protected bool isNoQuoteOnResetScale;
        public bool IsNoQuoteOnResetScale => this.isNoQuoteOnResetScale;

        protected int height;
        protected bool isNoHeightOnResetScale;

        public int Height
        {
            get
            {
                return this.height;
            }
            set
            {
                this.height = value;
                // Rounds up so a partly visible row is counted, and the double cast avoids integer
                // division. For example, height 200 with 19-pixel rows gives 10.53, which becomes
                // 11.
                this.TickOnScalperCount = (int)Math.Ceiling(this.height / (double)Tick_HeightPixel);
                // Retries ResetScale once a positive height arrives while isNoHeightOnResetScale
                // is set. This setter does not clear that flag.
                if (isNoHeightOnResetScale && value > 0)
                    ResetScale();
            }
        }

        private bool supportImpliedBook;
        public bool SupportImpliedBook
        {
            get
            {
                return this.supportImpliedBook;
            }
            private set
            {
                this.supportImpliedBook = value;
            }
        }

        /// <summary>
        /// Writing this public field directly skips BookTypeChanged; only the BookType setter
        /// raises it.
        /// </summary>
        public ImplicitOrderBookType bookType;
        public ImplicitOrderBookType BookType
        {
            get
            {
                return this.bookType;
            }
            set
            {
                this.bookType = value;
                BookTypeChanged?.Invoke();
            }
        }

        public event Action BookTypeChanged;

        public int TickOnScalperCount
        {
            get
            {
                return this.tickOnScalperCount;
            }
            protected set
            {
                this.tickOnScalperCount = value;
            }
        }
        int tickOnScalperCount;
        /// <summary>
        /// Changing this field does not recompute TickOnScalperCount until Height is assigned
        /// again.
        /// </summary>
        public int Tick_HeightPixel = 19;

        public Rectangle ScalperRectangle;
        bool useCustomTickSize;
        internal bool UseCustomTickSize
        {
            get => this.useCustomTickSize;
            set
            {
                // Equal values return early, so CustomTickSizeChanged fires only on a real change.
                if (this.useCustomTickSize == value)
                    return;
                this.useCustomTickSize = value;
                CustomTickSizeChanged?.Invoke();
            }
        }

        double customTickSize;
        internal double CustomTickSize
        {
            get
            {
                // Reports NaN while the custom tick size is disabled. The stored value is kept, so
                // enabling it again restores the earlier size.
                if (!UseCustomTickSize)
                    return double.NaN;
                return this.customTickSize;
            }
            set
            {
                if (this.customTickSize == value)
                    return;
                this.customTickSize = value;
                // Casting NaN or an infinity to decimal throws OverflowException. The precision is
                // stored before OnCustomTickSizeChanged and the event run, so both see the updated
                // value.
                CustomTickSizePrecision = CoreMath.GetValuePrecision((decimal)value);
                OnCustomTickSizeChanged();
                CustomTickSizeChanged?.Invoke();
            }
        }

        public event Action CustomTickSizeChanged;

        int customTickSizePrecision;
        public int CustomTickSizePrecision
        {
            get
            {
                return this.customTickSizePrecision;
            }
            private set
            {
                this.customTickSizePrecision = value;
            }
        }

        double currentBid;
        public double CurrentBid
        {
            get => this.currentBid;
            protected set
            {
                this.currentBid = value;
            }
        }
        double currentAsk;
        public double CurrentAsk
        {
            get => this.currentAsk;
            protected set
            {
                this.currentAsk = value;
            }
        }

        double currentHigh;
        public double CurrentHigh
        {
            get
            {
                return this.currentHigh;
            }
            protected set
            {
                this.currentHigh = value;
            }
        }
        double currentLow;
        public double CurrentLow
        {
            get
            {
                return this.currentLow;
            }
            protected set
            {
                this.currentLow = value;
            }
        }
        protected double maxSize;
        public double MaxSize
        {
            get
            {
                return this.maxSize;
            }
        }
        protected double maxCount;
        public double MaxCount
        {
            get
            {
                return this.maxCount;
            }
        }
        public List<ScalperDataItemBase> Items;
        protected double MaxUserVolume = 200.0;
        /// <summary>
        /// Writes 1.0 straight into the backing field, so no precision update or event happens.
        /// CustomTickSizePrecision stays 0, and a later assignment of 1.0 returns early without
        /// changing it.
        /// </summary>
        public Level2ModelBase()
        {
            this.ObjectSynchronizer = new object();
            this.Items = new List<ScalperDataItemBase>();
            this.animationQueue = new ConcurrentQueue<double>();
            this.ScrollMode = ScrollMode.NoScroll;
            this.customTickSize = 1.0;
        }
       
        public virtual void RecalculateItems()
        {

        }

        public virtual void ResetScale()
        {

        }

        internal virtual void Subscribe(int v)
        {

        }

        internal virtual void Unsubscribe(int v)
        {

        }

        public virtual void Dispose()
        {

        }

        /// <summary>
        /// Defaults to the count of Items; overrides may report a different count.
        /// </summary>
        public virtual int ItemsCount => this.Items.Count;

        public bool HasNoData
        {
            get
            {
                // && binds tighter than ||, so a real symbol counts as having data unless both bid
                // and ask are NaN. One missing side is not enough.
                return this.symbol == null || this.symbol.State == BusinessObjectState.Fake || double.IsNaN(this.symbol.Bid) && double.IsNaN(this.symbol.Ask);
            }
        }
        /// <summary>
        /// Assigned only in the constructor, since the setter is private, so the same object stays
        /// in place for the model's lifetime.
        /// </summary>
        object objectSynchronizer;
        public object ObjectSynchronizer
        {
            get
            {
                return this.objectSynchronizer;
            }
            private set
            {
                this.objectSynchronizer = value;
            }
        }
        public virtual IList<SettingItem> Settings
        {
            get
            {
                // Builds a new list on each read. The two trading flags are stored but hidden from
                // the user.
                var source = new List<SettingItem>();
                source.Add(new SettingItemBoolean(ScalperStrings.MouseTradingLocked, this.IsMouseTradingLocked) { VisibilityMode = VisibilityMode.Hidden });
                source.Add(new SettingItemBoolean(ScalperStrings.KeyBoardTradingActive, IsKeyBoardTradingActive) { VisibilityMode = VisibilityMode.Hidden });
                var tickRelation = new SettingItemRelationVisibility(USE_CUSTOM_TICK_SIZE_SI, true);
                source.Add(new SettingItemBoolean(USE_CUSTOM_TICK_SIZE_SI, UseCustomTickSize)
                {
                    Text = loc._("Use custom quotations"),
                    SortIndex = 30
                });
                // Reads the backing field rather than the CustomTickSize property, so the saved
                // value is the stored size even when disabled, where the property would return
                // NaN.
                source.Add(new SettingItemDouble(nameof(CustomTickSize), customTickSize)
                {
                    Relation = tickRelation,
                    Text = loc._("Quotations"),
                    SortIndex = 30,
                    DecimalPlaces = 8,
                    Increment = 1e-8,
                    Minimum = 1E-8
                });
                return source;
            }
            set
            {
                var setting = new SettingsHolder(value);
                // Every key is optional, and a missing key leaves the current value. The casts
                // assume the stored types, so a value of another type throws InvalidCastException.
                if (setting.TryGetValue(ScalperStrings.MouseTradingLocked, out var v))
                    this.IsMouseTradingLocked = (bool)v.Value;
                if (setting.TryGetValue(ScalperStrings.KeyBoardTradingActive, out v))
                    this.IsKeyBoardTradingActive = (bool)v.Value;
                // The flag is applied before the size, so handlers of the size's change event read
                // the real value instead of NaN.
                if (setting.TryGetValue(USE_CUSTOM_TICK_SIZE_SI, out v))
                    this.UseCustomTickSize = (bool)v.Value;
                if (setting.TryGetValue(nameof(CustomTickSize), out v))
                    this.CustomTickSize = (double)v.Value;
            }
        }

        public virtual void TimerTick()
        {

        }

        public virtual void TickAsync()
        {

        }

        /// <summary>
        /// Called from the CustomTickSize setter after the precision update and before
        /// CustomTickSizeChanged is raised.
        /// </summary>
        protected virtual void OnCustomTickSizeChanged()
        {
        }
    }
}
