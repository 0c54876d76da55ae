/*
 * Base for order-entry custom actions that run once by default. Execute takes the symbol from its
 * input. When the context requires trading confirmation, it passes OnAction to a Core alert as the
 * callback. Otherwise it runs OnAction at once and raises an alert afterwards. NeedRepeat, kept in
 * Settings, decides whether the action stays enabled after its first run.
 */
namespace TradingPlatform.PresentationLayer.Plugins.OrderEntry.CustomActions
{
    using System.Collections.Generic;
    using System.ComponentModel;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;

    internal abstract class CustomActionBase : CustomAction
    {
        public const string NeedRepeatKey = "NeedRepeat";
        /// <summary>
        /// When false, the first Execute disables the action.
        /// </summary>
        private bool needRepeat;
        /// <summary>
        /// Set on the first Execute and never cleared; the copy constructor does not copy it, so a
        /// clone starts as not yet executed.
        /// </summary>
        private bool wasExecuted;

        /// <inheritdoc cref="CustomAction(CustomAction)" path="/param"/>
        protected CustomActionBase(ICustomActionContext context)
            : base(context)
        {
        }
        
        /// <param name="origin"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        protected CustomActionBase(CustomActionBase origin)
            : base(origin) =>
            NeedRepeat = origin.NeedRepeat;

        /// <inheritdoc cref="CustomAction.Execute"/>
        public override void Execute(object obj)
        {
            // Enabled is cleared only on the first run of a non-repeating action, and this happens
            // before OnAction is reached.
            if (!NeedRepeat && !wasExecuted)
            {
                Enabled = false;
            }

            wasExecuted = true;
            var symbol = GetSymbol(obj);

            // With confirmation required, OnAction becomes the alert's callback instead of being
            // called here; without it, OnAction runs first and the alert carries no callback.
            if (Context.NeedConfirmTrading)
            {
                Core.Instance.Alert(
                    Type.GetDescription() + Strings.Action_description, 
                    symbol?.Name, 
                    symbol?.Connection?.Name,
                    () => OnAction(symbol));
            }
            else
            {
                OnAction(symbol);

                Core.Instance.Alert(
                    Type.GetDescription() + Strings.Action_description,
                    symbol?.Name,
                    symbol?.Connection?.Name,
                    null);
            }
        }

        /// <inheritdoc cref="CustomAction.DefaultSettings"/>
        public static new IList<SettingItem> DefaultSettings
        {
            get
            {
                IList<SettingItem> settings = CustomAction.DefaultSettings;
                settings.Add(new SettingItemBoolean(Strings.Need_repeat_on_candle_click, false));
                return settings;
            }
        }

        /// <summary>
        /// Uses the runtime class name, so each derived action reports its own name.
        /// </summary>
        private protected string SendingSource => GetType().Name;
        protected abstract void OnAction(Symbol symbol);

        protected virtual Symbol GetSymbol(object obj)
        {
            // Returns null when the input does not implement ICurrentSymbol or its CurrentSymbol
            // is null; the alert calls in Execute use null-conditional access for that case.
            if (obj is ICurrentSymbol { CurrentSymbol: { } symbol })
                return symbol;
            else return null;
        }

        /// <inheritdoc cref="CustomAction.Settings"/>
        #pragma warning disable CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.
        [Browsable(false)]
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                settings.Add(new SettingItemBoolean(Strings.Need_repeat_on_candle_click, NeedRepeat));
                return settings;
            }

            set
            {
                base.Settings = value;

                // NeedRepeat changes only when the item exists and is a SettingItemBoolean;
                // otherwise it keeps its value.
                if (value.GetItemByName(Strings.Need_repeat_on_candle_click) is SettingItemBoolean needRepeatItem)
                    NeedRepeat = (bool)needRepeatItem.Value;
            }
        }
        #pragma warning restore CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.

        internal bool NeedRepeat 
        {
            get => needRepeat;
            set
            {
                needRepeat = value;
            }
        }
    }
}
