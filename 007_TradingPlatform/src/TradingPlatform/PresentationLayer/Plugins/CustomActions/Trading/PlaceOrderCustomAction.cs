/*
 * Sends an order when the action fires, using order parameters kept in an OrderEntryModel. The
 * model is created with the action's type as its sending source, copied on Clone, and exposed
 * through Settings as a nested group so it can be saved and restored. Before each send,
 * TryUpdateOrderParameters replaces the stored symbol and account with the ones Core returns for
 * them and checks that both are in a usable state. PlaceOrder is called only after that check
 * passes.
 */
namespace TradingPlatform.PresentationLayer.Plugins.CustomActions.Trading
{
    using System.Collections.Generic;
    using TradingPlatform.BusinessLayer;
    using TradingPlatform.PresentationLayer.Plugins.Abstractions.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.CustomActions;
    using TradingPlatform.PresentationLayer.Plugins.OrderEntry;
    using TradingPlatform.PresentationLayer.Plugins.OrderEntry.CustomActions;

    /// <summary>
    /// CustomAction representing order sending that can be triggered by various chart actions (e.g. clicking a certain price or time bar or a chart's empty space).
    /// </summary>
    internal class PlaceOrderCustomAction : CustomActionBase
    {
        public const string OrderRequestKey = "OrderRequest";
        private readonly OrderEntryModel orderEntryModel;

        /// <inheritdoc cref="CustomAction.Type"/>
        public override CustomActionType Type => CustomActionType.PlaceOrder;

        /// <param name="context"><inheritdoc cref="CustomAction(CustomAction)" path="/param"/></param>
        public PlaceOrderCustomAction(ICustomActionContext context)
            : base(context) =>
            orderEntryModel = new OrderEntryModel
            {
                OrderParameters = new PlaceOrderRequestParameters
                {
                    SendingSource = Type.ToString(),
                },
            };

        /// <inheritdoc cref="CustomAction(CustomAction)" />
        private PlaceOrderCustomAction(PlaceOrderCustomAction origin)
            : base(origin) =>
            orderEntryModel = new OrderEntryModel(origin.orderEntryModel);

        /// <inheritdoc cref="CustomActionBase.OnAction"/>
        protected override void OnAction(Symbol symbol)
        {
            // The order is sent only when the parameters are PlaceOrderRequestParameters and both
            // the symbol and the account resolve and are in the Fine state; otherwise the call
            // does nothing.
            if (orderEntryModel.OrderParameters as PlaceOrderRequestParameters is { } orderParameters && TryUpdateOrderParameters())
            {
                Core.Instance.PlaceOrder(orderParameters);
            }
        }

        /// <inheritdoc cref="object.Clone"/>
        public override object Clone() => new PlaceOrderCustomAction(this);

        /// <inheritdoc cref="CustomAction.Settings"/>
        #pragma warning disable CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.
        public override IList<SettingItem> Settings
        {
            get
            {
                IList<SettingItem> settings = base.Settings;
                // Wraps the model's own settings in a single group item named OrderRequest_, which
                // the setter below looks for.
                settings.Add(new SettingItemGroup(Strings.OrderRequest_, orderEntryModel.Settings));
                return settings;
            }

            set
            {
                base.Settings = value;

                // The group's value can be a PlaceOrderRequestParameters object, used directly, or
                // a settings list applied to the model. Any other value, or a missing group,
                // leaves the model unchanged.
                if (value.TryGetItemByName(Strings.OrderRequest_, out SettingItem item))
                {
                    switch (item.Value)
                    {
                        case PlaceOrderRequestParameters orderParameters:
                            orderEntryModel.OrderParameters = orderParameters;
                            break;

                        case IList<SettingItem> list:
                            orderEntryModel.Settings = list;
                            break;
                    }
                }
            }
        }
        #pragma warning restore CS0618 // Suppressing obsoletion warnings that appear due to the overriding of an inherited property that was marked as obsoleted.

        /// <inheritdoc cref="CustomAction.DefaultSettings"/>
        public static new IList<SettingItem> DefaultSettings
        {
            get
            {
                IList<SettingItem> settings = CustomActionBase.DefaultSettings;
                settings.Add(new SettingItemInteger(Strings.AtomicName, 6));
                // The default group is taken from a fresh model with empty parameters.
                settings.Add(new SettingItemGroup(Strings.OrderRequest_, new OrderEntryModel { OrderParameters = new PlaceOrderRequestParameters { }, }.Settings));
                return settings;
            }
        }

        private bool TryUpdateOrderParameters()
        {
            // The symbol is replaced before the account is checked, so a false result for a
            // missing account can still leave an updated symbol behind.
            if (orderEntryModel.OrderParameters.Symbol is { } symbol)
                orderEntryModel.OrderParameters.Symbol = Core.Instance.GetSymbol(symbol.CreateInfo());
            else return false;

            if (orderEntryModel.OrderParameters.Account is { } account)
                orderEntryModel.OrderParameters.Account = Core.Instance.GetAccount(account.CreateInfo());
            else return false;

            // True only when both resolved objects report BusinessObjectState.Fine.
            return orderEntryModel.OrderParameters.Symbol.State == BusinessObjectState.Fine
                && orderEntryModel.OrderParameters.Account.State == BusinessObjectState.Fine;
        }
    }
}
