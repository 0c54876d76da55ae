/*
 * Holds an order as a local order until a chosen release time, then places the real order through
 * Core. OnPlaceOrder creates the local order, then blocks its thread, polling every 100 ms until
 * the time field reaches Core's UTC now. Edits to that local order flow back through
 * OnLocalOrderUpdated into the pending request and can move the release time. OnCancel or removal
 * of the local order cancels the shared token source and stops the wait, and the finally block
 * always unsubscribes and removes the local order.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.LocalOrders;
using TradingPlatform.BusinessLayer.Modules;
using TradingPlatform.BusinessLayer.Utils;

namespace TimedPlaceOrderStrategy
{
    public class ScheduledOrderPlacingStrategy : OrderPlacingStrategy
    {
        /// <summary>
        /// Request parameters with these names are not copied into the local order's additional
        /// info; every other parameter is copied as an Id/Value pair. The getter builds a new array
        /// on each access.
        /// </summary>
        public static string[] FixedParameters
        {
            get => ["Time in force", "Expiration", "Side", "Quantity", "Price", "TriggerPrice", "TrailOffset", "Comment", "Total", "Balance percent"];
        }
        private const string ERROR_TIME_IN_THE_PAST = "Order release time is in the past";

        /// <summary>
        /// A new source is created on each OnPlaceOrder call and is shared with OnCancel and the
        /// update handler; it stays null until the first placement, hence the null-conditional
        /// Cancel calls.
        /// </summary>
        private CancellationTokenSource cts;
        /// <summary>
        /// The release moment, compared against Core's UTC now. It is set from the "time" setting
        /// and replaced by the handler when the local order's release time item changes.
        /// </summary>
        private DateTime time;

        /// <summary>
        /// The strategy constructor. Called by the Core after creating the class instance.
        /// </summary>
        public ScheduledOrderPlacingStrategy() : base()
        {
            this.Name = "Scheduled";
        }

		/// <summary>
		/// Trigger a new market or pending order (calling by Core).
        /// This method is called when the user clicks 'Buy' or 'Sell' (or other actions) in the Quote Panel.
		/// </summary>
		protected override void OnPlaceOrder(PlaceOrderRequestParameters placeOrderRequest)
		{
            // A time strictly earlier than now is rejected before any local order exists; a time
            // equal to now passes and the loop below exits at once.
            if (this.time < Core.Instance.TimeUtils.DateTimeUtcNow)
                throw new ArgumentException(ERROR_TIME_IN_THE_PAST);

            // Declared outside the try so the finally block and the local handler both see the id
            // that AddOrder assigns.
            string localOrderId = string.Empty;
            try
            {
                var additionalInfo = placeOrderRequest.AdditionalParameters
                    .Where(i => !FixedParameters.Contains(i.Name))
                    .Select(i => new AdditionalInfoItem(){Id = i.Name, Value = i.Value}).ToList();
                // Storing the release time under ORDER_RELEASE_TIME lets the handler read back
                // edits made to it on the local order.
                additionalInfo.Add(new AdditionalInfoItem(){Id = ScheduledOrderType.ORDER_RELEASE_TIME, Value = this.time});

                var order = new LocalOrder()
                {
                    Symbol = placeOrderRequest.Symbol,
                    Account = placeOrderRequest.Account,
                    Side = placeOrderRequest.Side,
                    TotalQuantity = placeOrderRequest.Quantity,
                    OrderType = new ScheduledOrderType(placeOrderRequest.OrderType, () => this.time),
                    TimeInForce = placeOrderRequest.TimeInForce,
                    Price = placeOrderRequest.Price,
                    TriggerPrice = placeOrderRequest.TriggerPrice,
                    TrailOffset = placeOrderRequest.TrailOffset,
                    AdditionalInfo = new AdditionalInfoCollection(additionalInfo.ToArray()),
                };

                localOrderId = Core.Instance.LocalOrders.AddOrder(order);

                // Subscribed only after AddOrder, so the handler's id filter already has a real id
                // to match.
                Core.Instance.LocalOrders.Updated += OnLocalOrderUpdated;

                this.cts = new CancellationTokenSource();
                var ct = this.cts.Token;
                // The time is re-read on every pass, so a later release time set by the handler
                // extends the wait: release at 10:00 edited to 10:05 keeps polling until 10:05. A
                // cancel during a delay ends the loop through an exception from Wait, and the
                // finally block still runs.
                while (!ct.IsCancellationRequested && this.time > Core.Instance.TimeUtils.DateTimeUtcNow)
                {
                    Task.Delay(100, ct).Wait(ct);
                }

                // Reached when cancellation lands between delays; no order is placed.
                if (ct.IsCancellationRequested)
                    return;

                placeOrderRequest.SendingSource = this.Name; // Note: The method sets the order source with SendingSource of an order. It doesn't send a request, it updates the order source (if the order is sent). 
                // The request now carries any price, quantity, TIF and parameter edits the handler
                // copied from the local order.
                var orderResult = Core.Instance.PlaceOrder(placeOrderRequest);

                if (orderResult.Status == TradingOperationResultStatus.Failure)
                    throw new Exception(orderResult.Message);
            }
            finally
            {
                // Runs on release, cancel and failure alike, so the local order never outlives
                // this call.
                Core.Instance.LocalOrders.Updated -= OnLocalOrderUpdated;
                Core.Instance.LocalOrders.RemoveOrder(localOrderId);
            }

            // A local function, so it captures localOrderId and placeOrderRequest for this
            // placement only.
            void OnLocalOrderUpdated(object sender, LocalOrderEventArgs e)
            {
                LocalOrder localOrder = e.LocalOrder;
                if (localOrderId != localOrder.Id)
                    return;

                // Removal of the local order is treated as a cancel of the scheduled placement.
                if (e.Lifecycle == EntityLifecycle.Removed)
                {
                    this.cts?.Cancel();
                    return;
                }

                // Mirrors edits of the local order into the request that will be sent at release
                // time.
                placeOrderRequest.Price = localOrder.Price;
                placeOrderRequest.TriggerPrice = localOrder.TriggerPrice;
                placeOrderRequest.TrailOffset = localOrder.TrailOffset;
                placeOrderRequest.Quantity = localOrder.TotalQuantity;
                placeOrderRequest.TimeInForce = localOrder.TimeInForce;

                var settings = placeOrderRequest.AdditionalParameters;
                settings.UpdateValues(localOrder.AdditionalInfo);
                placeOrderRequest.AdditionalParameters = settings;

                // Only a changed value is applied and logged; the polling loop sees it on its next
                // check, so an earlier time releases sooner.
                if (localOrder.AdditionalInfo.TryGetItem(ScheduledOrderType.ORDER_RELEASE_TIME, out var scheduleItem))
                {
                    var orderReleaseTime = (DateTime)scheduleItem.Value;
                    if (time != orderReleaseTime)
                    {
                        time = orderReleaseTime;
                        Log($"New order release time = {time:g}");
                    }
                }
            }
        }

        /// <summary>
        /// The method is called by the Cancel button of the strategy.
        /// </summary>
        protected override void OnCancel()
        {
            this.cts?.Cancel();
        }

        public override IList<SettingItem> Settings
        {
            get
            {
                var list = base.Settings;
                // Appended to the base settings; the setter below finds it again by the same
                // "time" name.
                list.Add(new SettingItemDateTime("time", this.time)
                {
                    Text = loc._("Time:"),
                    Format = DatePickerFormat.DateAndTimeSeconds,
                });
                return list;
            }
            set
            {
                base.Settings = value;
                if (value?.GetItemByName("time") is SettingItemDateTime itemTime)
                    this.time = (DateTime)itemTime;
            }
        }

        #region Custom types

        /// <summary>
        /// Wraps the request's order type: behavior, fill price, allowed TIFs, balance calculator
        /// and confirm messages come from the base type, while Id is always "Scheduled" and Name
        /// and Abbreviation are prefixed.
        /// </summary>
        private class ScheduledOrderType : OrderType
        {
            public const string ORDER_RELEASE_TIME = "orderReleaseTime";

            private readonly OrderType baseOrderType;
            private readonly Func<DateTime> getScheduleTimeFunc;

			public override string Id => "Scheduled";
			public override string Name => "Scheduled " + this.baseOrderType.Name;
			public override string Abbreviation => "S-" + this.baseOrderType.Abbreviation;
			public override OrderTypeBehavior Behavior => this.baseOrderType.Behavior;

			public ScheduledOrderType(OrderType baseOrderType, Func<DateTime> getScheduleTimeFunc) : base(baseOrderType.AllowedTifs)
			{
				this.baseOrderType = baseOrderType;
                this.getScheduleTimeFunc = getScheduleTimeFunc;
                this.BalanceCalculatorFactory = this.baseOrderType.BalanceCalculatorFactory;
            }

            public override IList<SettingItem> GetOrderSettings(OrderRequestParameters parameters, FormatSettings formatSettings)
            {
                var settings = this.baseOrderType.GetOrderSettings(parameters, formatSettings);
                // Adds a release time field filled from the delegate, named ORDER_RELEASE_TIME,
                // which is the key the handler and the validation read.
                settings.Add(new SettingItemDateTime(ORDER_RELEASE_TIME, this.getScheduleTimeFunc()){Text = loc._("Release time")});
                return settings;
            }

            public override double GetFillPrice(OrderRequestParameters parameters)
            {
                return this.baseOrderType.GetFillPrice(parameters);
            }

            protected override string GetPlaceConfirmMessage(PlaceOrderRequestParameters placeRequest, FormatSettings formatSettings)
            {
                return this.baseOrderType.GetConfirmMessage(placeRequest, formatSettings);
            }

            protected override string GetModifyConfirmMessage(ModifyOrderRequestParameters modifyRequest, FormatSettings formatSettings)
            {
                return this.baseOrderType.GetConfirmMessage(modifyRequest, formatSettings);
            }

            public override string GetCancelConfirmMessage(CancelOrderRequestParameters cancelRequest, FormatSettings formatSettings)
            {
                return this.baseOrderType.GetCancelConfirmMessage(cancelRequest, formatSettings);
            }

            public override ValidateResult ValidateOrderRequestParameters(OrderRequestParameters parameters)
            {
                // Rejects a release time equal to now as well as earlier ones, stricter than the
                // check in OnPlaceOrder; if the item is absent the check is skipped and only base
                // validation applies.
                if (parameters.AdditionalParameters.TryGetValue(ORDER_RELEASE_TIME, out DateTime scheduleRelease) && scheduleRelease <= Core.Instance.TimeUtils.DateTimeUtcNow)
                    return ValidateResult.NotValid(ERROR_TIME_IN_THE_PAST);

                return base.ValidateOrderRequestParameters(parameters);
            }
        }

        #endregion
	}
}
